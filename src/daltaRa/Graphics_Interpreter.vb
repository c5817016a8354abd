Imports daltaRa.Common
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Data
Imports TelroLix.Extensions

''' <summary>
''' Draws the instrument state from controller graphic messages. Each Graphic_* handler returns True
''' for the command ids it owns, even when the target form is missing and nothing is drawn.
''' </summary>
Module Graphics_Interpreter

#Region "Public and Private Variables"

    ''' <summary>
    ''' Index of the newest volume segment; -1 means the barrel is drawn empty.
    ''' </summary>
    Public Segment As Integer = -1
    ''' <summary>
    ''' While True, StatusRun and MoveBySteps return at once, so status and position displays stay
    ''' frozen.
    ''' </summary>
    Public scanning As Boolean = False
    Private ActiveArrow As Object
    ''' <summary>
    ''' Index of the current band within VolumeSegment(Segment); reset to 0 whenever a segment is
    ''' opened.
    ''' </summary>
    Private SourceCounter As Integer = -1
    Private CurrentTool As Integer = -1
    Private ToolLoadSpeed As Integer = 2
    Private ToolUnLoadSpeed As Integer = 2
    ''' <summary>
    ''' Plunger steps at which the running aspirate or dispense animation ends. In Normal mode it
    ''' holds the last plunger step that was drawn.
    ''' </summary>
    Private TargetSteps As Single = 0
    ''' <summary>
    ''' Dispense total already drawn. It is reset to 0 by each Dispense command so that every report
    ''' can be turned into a delta.
    ''' </summary>
    Private prevDispSteps As Single
    Private PrevTarget As String
    Private StartPSteps As Single
    ''' <summary>
    ''' Last aspirated source group, compared with the next one to decide whether a new colour band
    ''' starts.
    ''' </summary>
    Private PrevSourceGroup As Integer = -20
    Private AspirateSource As String
    ''' <summary>
    ''' Sum of band volumes for each segment, rebuilt by SetFillBlend and kept the same length as
    ''' VolumeSegment.
    ''' </summary>
    Private segmentVolume() As Single
    Private TotalVolume As Single
    Private PlungerLength As Single
    Private NeedleLength As Single
    Private StepsFullScale As Single
    Private NewSource As Boolean
    Private FootPos As Integer
    '### for dispense volume ###
    Private Class SegData
        Public Index As Integer
        Public Source As Integer
        Public Volume As Single
        Public Color As Color
        Public PercentVol As Single
    End Class
    ''' <summary>
    ''' Segments of drawn liquid separated by air. Nothing means the barrel is empty.
    ''' </summary>
    Private VolumeSegment() As List(Of SegData)
    '###############################################

    Private m_Xsteps As Single
    Private m_Ysteps As Single
    Private m_Zsteps As Single
    Private m_Fsteps As Single
    Private m_Gsteps As Single
    Private m_Rsteps As Single
    Private m_Psteps As Single
    Private pval As Single
    Private pval2 As Single

    Public XSpeed As Single
    Public YSpeed As Single
    Public ZSpeed As Single
    Public FSpeed As Single
    Public GSpeed As Single
    Public RSpeed As Single
    Public PSpeed As Single

    Public XTarget As Single
    Public YTarget As Single
    Public ZTarget As Single
    Public FTarget As Single
    Public GTarget As Single
    Public RTarget As Single
    Public PTarget As Single

    ''' <summary>
    ''' Selects which foot axes MoveFZ drives: 0 is F, 1 is G, 2 is both.
    ''' </summary>
    Public FootModeSet As Integer
    Private LHMode As LH_Mode
    Private Enum LH_Mode
        None = 0
        Normal = 1
        Aspirate = 2
        Dispense = 3
    End Enum
    Public Event BumperFault(ByVal sender As Object, ByVal args As String())

#End Region
    ''' <summary>
    ''' Animated display positions driven by DoMove. R and P are Integer, so values assigned to them
    ''' are rounded to whole units.
    ''' </summary>
    Private X As Single
    Private Y As Single
    Private Z As Single
    Private F As Single
    Private G As Single
    Private R As Integer
    Private P As Integer
    ''' <summary>
    ''' InstallTool looks tools up here by serial number.
    ''' </summary>
    Public toolList As Generic.List(Of daltaRa.Database.DbTool)
    Private m_Active_Form As System.Windows.Forms.Form
    Public showBumpError As Boolean = True

    Public Property Active_Form() As System.Windows.Forms.Form
        Get
            Return m_Active_Form
        End Get
        Set(ByVal value As System.Windows.Forms.Form)
            m_Active_Form = value
        End Set
    End Property

    ''' <summary>
    ''' Logo colour restored when power returns to the DC supply.
    ''' </summary>
    Public DefaultLogoColor As daltaRa.Common.SamplerData.LEDColors = Common.SamplerData.LEDColors.Blue


    ''' <summary>
    ''' Passes each controller message to the handlers in turn. The first one returning True owns
    ''' the command, so an id claimed by two handlers goes to the earlier one. Id 0 is ignored, and
    ''' exceptions are logged here rather than passed back to the sender.
    ''' </summary>
    Public Sub Graphic_Handler(ByVal Opcode As Common.wfGraphicEventArgs)
        Dim GraphicInterpreter As daltaRa.Common.EnumGraphicCommandID = Opcode.GraphicMessageID
        Dim ArgString As String = Opcode.GetArgs
        Dim OpStatus As Boolean = False

        If GraphicInterpreter = 0 Then Exit Sub

        Try
            'Position
            OpStatus = Graphic_POSITION(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'Status
            OpStatus = Graphic_STATUS(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'Tool
            OpStatus = Graphic_TOOL(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'Display
            OpStatus = Graphic_DISPLAY(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'DATATABLE
            OpStatus = Graphic_DATATABLE(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'Liquid Handling
            OpStatus = Graphic_LIQUIDHANDLING(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'Object Groups
            OpStatus = Graphic_OBJECTGROUPS(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'DataSet
            OpStatus = Graphic_DATASET(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'Comms Message
            OpStatus = Graphic_COMMS(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'scans
            OpStatus = Graphic_SCANS(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'Calibration
            OpStatus = Graphic_CALIBRATION(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            'ACCESSORIES
            OpStatus = Graphic_ACCESSORIES(GraphicInterpreter, ArgString)
            If OpStatus Then Exit Sub

            ' Reached only when no handler claimed the command id.
            DebugHelper.WriteDebugWarning(String.Format("Unprocessed graphic command: {0}", GraphicInterpreter))
        Catch ex As Exception
            DebugHelper.WriteDebugInfo("Graphics Interpreter - " & ex.Message)
            DebugHelper.WriteDebugError(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Splits at the first comma: "A,B,C" gives ("A","B,C"). Without a comma both items are
    ''' Nothing.
    ''' </summary>
    Private Function GetFirstArgAndResultineString(ByVal args As String) As Tuple(Of String, String)
        Dim a As Integer
        Dim j As Char
        Dim key As String
        Dim params As String
        j = ","
        a = args.IndexOf(j)
        If a > -1 Then
            params = args.Substring(a + 1) 'result ineString
            key = args.Substring(0, a)  'first ArgString
        End If

        Return New Tuple(Of String, String)(key, params)
    End Function
    ''' <summary>
    ''' DataTableDisplay arguments are title, message and JSON. Only the first two commas split, so
    ''' the JSON may contain commas. A null table closes the message instead of showing one.
    ''' </summary>
    Private Function Graphic_DATATABLE(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal ArgString As String = "") As Boolean

        Dim Results As Boolean = False
        Dim title As String = ""
        Dim message As String = ""
        Dim Data As String


        Select Case Graphic
            Case Common.EnumGraphicCommandID.DataTableDisplay
                If ArgString <> "" Then
                    If ArgString.Contains("") Then
                        Dim firstTuple As Tuple(Of String, String) = GetFirstArgAndResultineString(ArgString)
                        title = firstTuple.Item1

                        Dim secondTuple As Tuple(Of String, String) = GetFirstArgAndResultineString(firstTuple.Item2)
                        message = secondTuple.Item1

                        Data = secondTuple.Item2
                    End If
                End If


                Dim dt As DataTable = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(Data)

                Dim dialog As New FrmDialog
                If dt Is Nothing Then
                    dialog.CloseMessage()
                Else
                    dialog.DisplayMessage(title, message, Nothing, , , , True, False, False, , dt, True)
                    dialog.ShowDialog(Active_Form)
                End If

                ' A form shown with ShowDialog is not disposed when it closes, so it is disposed
                ' here.
                dialog.Dispose()
                dialog = Nothing
                Results = True
        End Select
        Return Results
    End Function


    ''' <summary>
    ''' Also called by InstallTool to record the tool index. An unknown DataSetAdd category returns
    ''' False, so the command continues to the later handlers.
    ''' </summary>
    Public Function Graphic_DATASET(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal ArgString As String = "") As Boolean

        Dim OpStatus As Boolean = True
        Dim arg() As String = Nothing
        If ArgString <> "" Then
            arg = Split(ArgString, ",")
        End If
        Select Case Graphic
            Case Common.EnumGraphicCommandID.DataSetAdd
                Select Case SysTools.Unify(arg(0))
                    Case "TOOL"
                        ActiveToolIndex = arg(1)
                    Case "IN", "INPUT", "INGROUP"
                        ActiveInGroupIndex = arg(1)
                    Case "REAG", "REAGENT"
                        ActiveAuxGroupIndex = arg(1)
                    Case "OUT", "OUTPUT", "OUTGROUP"
                        ActiveOutGroupIndex = arg(1)
                    Case Else
                        OpStatus = False
                End Select
            Case Common.EnumGraphicCommandID.TabScroll_Tool
                ScrollTools(arg(0), arg(1))

            Case Common.EnumGraphicCommandID.TabScroll_Task
                ScrollTasks(arg(0), arg(1))

            Case Common.EnumGraphicCommandID.ShowTaskAcc
                wr.ShowTaskAcc(arg(0), arg(1))

            Case Common.EnumGraphicCommandID.ShowTasksAccesories
                If IsNothing(wr) Then Return True
                If arg.Count = 1 Then
                    wr.ShowAcc(arg(0))
                Else
                    wr.ShowTaskAcc(arg(0), arg(1))
                End If

            Case Common.EnumGraphicCommandID.HideWashStation
                wr.Hide_WashStation(arg(0).ToBoolean)


            Case Common.EnumGraphicCommandID.Tab_Scroll_PreTask 'Red
                If IsNothing(arg) Then
                    ScrollTasks("Pre|Task", "")
                Else
                    ScrollTasks("Pre|Task", arg(0))
                End If

            Case Common.EnumGraphicCommandID.WorkFlowState
                If Not IsNothing(wr.m_workflowController) Then
                    If IsNumeric(arg(0)) Then
                        ' Accepts a state number or an EnumRunState member name. An unknown name
                        ' makes Enum.Parse throw, and Graphic_Handler logs it.
                        wr.m_workflowController.State = CInt(arg(0))
                    Else
                        wr.m_workflowController.State = CInt([Enum].Parse(GetType(daltaRa.Common.EnumRunState), arg(0)))
                    End If
                End If

            Case Common.EnumGraphicCommandID.Tab_Scroll_PostTask 'Red
                If IsNothing(arg) Then
                    ScrollTasks("Post|Task", "")
                Else
                    ScrollTasks("Post|Task", arg(0))
                End If

            Case Else
                OpStatus = False

        End Select
        Return OpStatus
    End Function

    ''' <summary>
    ''' The empty Catch leaves OpStatus True, so a command that fails here still counts as handled
    ''' and is not logged.
    ''' </summary>
    Private Function Graphic_COMMS(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal argstring As String = "") As Boolean

        Dim OpStatus As Boolean = True
        Dim arg() As String = Nothing
        If argstring <> "" Then arg = Split(argstring, ",")

        Try
            Select Case Graphic

                Case Common.EnumGraphicCommandID.ShowTransportCommMsg
                    FrmDialog.ShowCommsMsg(arg(0), arg(1).ToBoolean)
                    FrmDialog.Show()

                Case Common.EnumGraphicCommandID.ShowConnect
                    DirectCast(Active_Form, iShowConnect).Show_Connect(arg(0).ToBoolean)

                Case Common.EnumGraphicCommandID.WorkFlowEnd
                    If IsNothing(wr) Then Return True
                    wr.ExternalAbort()

                ' Claimed with no action so it is not passed on or logged as unprocessed.
                Case Common.EnumGraphicCommandID.SendTask_NOABORT

                Case Else
                    OpStatus = False

            End Select
        Catch
        End Try

        Return OpStatus

    End Function

    Private Function Graphic_STATUS(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal argstring As String = "") As Boolean
        Dim DecLocation As Integer
        Dim bit As Byte
        Dim OpStatus As Boolean = True
        Dim arg() As String = Nothing
        Dim NumFormat As String = "#####0.00"

        If argstring <> "" Then
            arg = Split(argstring, ",")
        End If
        Dim logoColor As Common.SamplerData.LEDColors = DefaultLogoColor

        ' A missing argument or form skips only the failing statement, so a partial status message
        ' still updates whatever it can.
        On Error Resume Next 'If run_1 cancelled could be NULL

        Select Case Graphic
            ' StatusRun arguments: arg(0) is the run state, arg(2) the fault text, arg(3) a
            ' one-character bit mask for sensors and power, and arg(5) a one-character bit mask
            ' for the position highlights.
            Case Common.EnumGraphicCommandID.StatusRun '
                'arg(0) = Busystop,DoorClose,Daltara status,Temp
                If IsNothing(arg) Then
                    Return True
                End If

                If IsNothing(wr) Then
                    Return True
                End If

                If scanning Then
                    Return True
                End If

                Dim isRunningDemoMode As Integer = 0
                ' Fixed at 3, so outside simulation mode the idle panel always turns GreenYellow.
                isRunningDemoMode = 3
                ' The "_STEPS" suffix is dropped, so "IDLE_STEPS" is treated as IDLE.
                arg(0) = Replace(arg(0), "_STEPS", "")
                If SysTools.Unify(arg(0)) = "IDLE" Then
                    If Common.Mode.IsDemo And CommonSettings.SimulationMode Then
                        wr.SysStatus.AuxText = "SIM MODE"
                    Else
                        wr.SysStatus.AuxText = String.Format("{0}", arg(0)) '
                        If isRunningDemoMode > 0 Then
                            wr.pnlIdle.ColorFillSolid = Color.GreenYellow
                        End If
                    End If
                Else
                    wr.pnlIdle.ColorFillSolid = Color.DarkGray
                    wr.SysStatus.AuxText = String.Format("{0}", arg(0))
                    If SysTools.Unify(arg(0)) = "FAULT" Then
                        ' When IgnoreBumperFault is set, a FAULT state only shows its text: no red
                        ' panel, logo change or error log.
                        If Not Sampler.daltaRaSampler.Instance.IgnoreBumperFault Then
                            ' A fault name other than "Bumper" or blank replaces the state text
                            ' with the "FF_" prefix removed. The font is resized to fit between
                            ' sn(3) and sn(7).
                            If arg(2) <> "Bumper" And arg(2) <> "" Then
                                Dim t As String = Replace(arg(2), "FF_", "")
                                wr.SysStatus.AuxText = String.Format("{0}", t)
                                Dim FS As Integer = SysTools.FontSize_ToFit(wr.SysStatus, wr.SysStatus.TextMargin, t, SysTools.sn(3), SysTools.sn(7))
                                wr.SysStatus.AuxFont = eFont.Font(wr.SysStatus.AuxFont.FontFamily, FS)
                            End If
                            wr.pnlIdle.ColorFillSolid = Color.Red
                            logoColor = Common.SamplerData.LEDColors.Red
                            wr.SetInstrumentLogoColor(logoColor)
                            DebugHelper.WriteDebugError(String.Format("{0}  [{1}]", arg(0), arg(2)))
                        End If
                    End If
                End If

                If Not Common.Mode.IsDemo Then
                    ' If arg(3) is empty or below '0', bit stays 0, and the power check below
                    ' takes the back-up battery branch.
                    If arg(3) <> "" And Asc(arg(3)) > 47 Then

                        ' The character code minus 48 gives the mask, so '6' gives 6: bit 4 (tube,
                        ' lime) and bit 2 (bumper, red), with bit 8 clear meaning battery.
                        ' Characters past '9' carry higher values, so ':' gives 10.
                        DecLocation = Asc(arg(3)) - 48
                        bit = CByte(DecLocation)
                        If ((bit And &H4) = &H4) Then
                            wr.pnlTubeDetect.ColorFillSolid = Color.LimeGreen
                        Else
                            If ((bit And &H1) = &H1) Then
                                wr.pnlTubeDetect.ColorFillSolid = Color.Orange
                            Else
                                wr.pnlTubeDetect.ColorFillSolid = Color.Transparent
                            End If
                        End If
                        If ((bit And &H2) = &H2) Then
                            wr.pnlBumper.ColorFillSolid = Color.Red
                        Else
                            wr.pnlBumper.ColorFillSolid = Color.Transparent
                        End If
                    End If
                    'tablet power. This info comes from Power Alert Signals
                    If (((bit And &H8) = &H8)) Or Common.Mode.IsDemo Then
                        ' The power source is changed and written to the audit trail only on a
                        ' transition, so repeated status messages do not add audit entries.
                        If Sampler.daltaRaSampler.PowerSource <> Sampler.daltaRaSampler.PowerType.DCPowerSupply Then
                            Sampler.daltaRaSampler.PowerSource = Sampler.daltaRaSampler.PowerType.DCPowerSupply
                            daltaRa.PresentationLayer.Models.AuditTrailsModel.ReportAction("System", "", EnumAuditEventLabel.daltaRaPowerSourceChanged.ToString, "daltaRa Power Source changed to DC Power Supply")

                            If Not IsNothing(wr.pnlBatteryPower) Then
                                wr.pnlBatteryPower.Visible = False
                                Sampler.daltaRaSampler.Instance.ReturnVoltage = Sampler.daltaRaSampler.sReadVoltage.Disabled
                                If My.Forms.frmPowerStatus.Visible Then
                                    My.Forms.frmPowerStatus.pnlDaltaraPowerSource.AuxText = "DC Power supply"
                                End If
                                logoColor = DefaultLogoColor
                                wr.SetInstrumentLogoColor(logoColor, True)
                            End If
                        End If
                    Else
                        If (((bit And &H8) <> &H8)) Then
                            If Sampler.daltaRaSampler.PowerSource <> Sampler.daltaRaSampler.PowerType.BackUpBattery Then
                                Sampler.daltaRaSampler.PowerSource = Sampler.daltaRaSampler.PowerType.BackUpBattery
                                daltaRa.PresentationLayer.Models.AuditTrailsModel.ReportAction("System", "", EnumAuditEventLabel.daltaRaPowerSourceChanged.ToString, "daltaRa Power Source changed to Back-up Battery")

                                If Not IsNothing(wr.pnlBatteryPower) Then
                                    wr.pnlBatteryPower.Visible = True
                                    Sampler.daltaRaSampler.Instance.ReturnVoltage = Sampler.daltaRaSampler.sReadVoltage.Battery
                                    If My.Forms.frmPowerStatus.Visible Then
                                        My.Forms.frmPowerStatus.pnlDaltaraPowerSource.AuxText = "Back-up Battery"
                                    End If
                                End If

                                logoColor = Common.SamplerData.LEDColors.Yellow
                                wr.SetInstrumentLogoColor(logoColor, True)
                            End If
                            ' Battery voltage text is refreshed on every status message while on
                            ' battery, not only on the transition.
                            If Not IsNothing(wr.pnlBatteryPower) Then wr.pnlBatteryPower.AuxText = Sampler.daltaRaSampler.Instance.batteryVoltage.ToString
                        End If
                    End If
                End If

                If SystemSettings.AspectRatio = "3:2" Then

                    If arg(5) <> String.Empty Then

                        ' Bit n of (code - 48) lights Pos(n) for n = 0 to 6. For example 'A' gives
                        ' 17, which highlights Pos(0) and Pos(4).
                        DecLocation = Asc(arg(5)) - 48
                        Dim bit2 As Byte
                        bit2 = CByte(DecLocation)
                        Dim b As Color = Color.GreenYellow
                        Dim c As String = Nothing
                        c = ""
                        If ((bit2 And &H1) = &H1) Then
                            wr.Pos(0).HL_LineColor = b
                        Else
                            wr.Pos(0).HL_LineColor = Color.Transparent
                        End If
                        If ((bit2 And &H2) = &H2) Then
                            wr.Pos(1).HL_LineColor = b
                        Else
                            wr.Pos(1).HL_LineColor = Color.Transparent
                        End If
                        If ((bit2 And &H4) = &H4) Then
                            wr.Pos(2).HL_LineColor = b
                        Else
                            wr.Pos(2).HL_LineColor = Color.Transparent
                        End If
                        If ((bit2 And &H8) = &H8) Then
                            wr.Pos(3).HL_LineColor = b
                        Else
                            wr.Pos(3).HL_LineColor = Color.Transparent
                        End If
                        If ((bit2 And &H10) = &H10) Then
                            wr.Pos(4).HL_LineColor = b
                        Else
                            wr.Pos(4).HL_LineColor = Color.Transparent
                        End If
                        If ((bit2 And &H20) = &H20) Then
                            wr.Pos(5).HL_LineColor = b
                        Else
                            wr.Pos(5).HL_LineColor = Color.Transparent
                        End If
                        If ((bit2 And &H40) = &H40) Then
                            wr.Pos(6).HL_LineColor = b
                        Else
                            wr.Pos(6).HL_LineColor = Color.Transparent
                        End If

                    End If

                End If

                Return OpStatus
            Case Common.EnumGraphicCommandID.BusyBox

                If IsNothing(wr) Then
                    Return True
                End If

                ' Multi-thread mode is switched off around GetStatus_ON and switched back on only
                ' if it was on before.
                Dim LocalMultiTHreadControl As Object = daltaRa.Common.Status.MultiThreadMode

                If LocalMultiTHreadControl = True Then
                    daltaRa.Common.Status.MultiThreadMode = False
                End If

                If arg(0) = "1" Then
                    GetStatus_ON(True)
                Else
                    GetStatus_ON(False)
                End If

                If LocalMultiTHreadControl = True Then
                    daltaRa.Common.Status.MultiThreadMode = True
                End If

                Return OpStatus
            Case Common.EnumGraphicCommandID.Locklock
                If IsNothing(wr) Then
                    Return True
                End If

                If (arg(0) = "1") Then
                    wr.Show_Locked(True)
                Else
                    wr.Show_Locked(False)
                End If

                Return OpStatus
            Case Common.EnumGraphicCommandID.ChangePowerSource
                If IsNothing(wr) Then
                    Return True
                End If

                wr.TabletPowerWarning(arg(0))
                Return OpStatus
            Case Common.EnumGraphicCommandID.UpdateBumper
                If IsNothing(wr) Then
                    Return True
                End If

                Select Case UCase(arg(0))
                    Case "0"
                        wr.pnlBumper.Text = "x"
                    Case "1"
                        wr.pnlBumper.Text = ""
                    Case "2"
                        wr.pnlBumper.Text = "b"
                    Case "3"
                        wr.pnlBumper.Text = "s"
                        OpStatus = True ' so that code does not go forward
                End Select

                Return OpStatus

            Case Common.EnumGraphicCommandID.BumperError
                If IsNothing(wr) Then
                    Return True
                End If
                ' Claimed whatever the argument is; no display change is made.
                Select Case arg(0)
                    Case "BUMPER"
                        OpStatus = True
                End Select

            Case Common.EnumGraphicCommandID.ShowMessage, Common.EnumGraphicCommandID.FORM_MESSAGE ' Blocking Message
                Dim DialogMsg As String = arg(0)
                Dim DialogMsg_1 As String = arg(1)

                FrmDialog.DisplayMessage(DialogMsg, DialogMsg_1, Nothing)

                FrmDialog.ShowDialog(Active_Form)
            Case Else

                OpStatus = False
        End Select
        Return OpStatus
    End Function

    ''' <summary>
    ''' Try/Finally without Catch: an exception reaches Graphic_Handler, which logs it and stops
    ''' dispatching.
    ''' </summary>
    Private Function Graphic_POSITION(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal argstring As String = "") As Boolean
        Dim tVal As Integer
        Dim OpStatus As Boolean = True
        Dim arg() As String = Nothing
        Dim NumFormat As String = "#####0.00"

        If argstring <> "" Then arg = Split(argstring, ",")

        Try

            Select Case Graphic

                Case Common.EnumGraphicCommandID.MoveBySteps
                    If scanning Then Return True

                    'this is good for commands where we want to increment / decrement the steps position without changing speed
                    If IsNothing(wr) Then Return True

                    ' MoveBySteps order is X,Y,Z,F,G,R,P. SetPosition uses X,Y,Z,P,F,G,R instead.
                    m_Xsteps = CSng(arg(0))
                    m_Ysteps = CSng(arg(1))
                    m_Zsteps = CSng(arg(2))
                    m_Fsteps = CSng(arg(3))
                    m_Gsteps = CSng(arg(4))
                    m_Rsteps = CSng(arg(5))
                    m_Psteps = CSng(arg(6))

                    NumFormat = "#####0.00"

                    With wr

                        ' "#####0.00" gives two decimals and at least one integer digit: 3.14159
                        ' shows as "3.14", 0.5 as "0.50".
                        .Pos(0).AuxText = Format(m_Xsteps * Common.SamplerData.XSteps_to_mm, NumFormat)
                        .Pos(1).AuxText = Format(m_Ysteps * Common.SamplerData.YSteps_to_mm, NumFormat)
                        .Pos(2).AuxText = Format(m_Zsteps * Common.SamplerData.ZSteps_to_mm, NumFormat)
                        .Pos(3).AuxText = Format(m_Fsteps * Common.SamplerData.FSteps_to_mm, NumFormat)
                        ' The G axis shares the F axis mm scale.
                        .Pos(4).AuxText = Format(m_Gsteps * Common.SamplerData.FSteps_to_mm, NumFormat)
                        .Pos(5).AuxText = Format(m_Rsteps * Common.SamplerData.RSteps_to_degrees, NumFormat)

                        pval = (m_Psteps * Common.SamplerData.PSteps_to_mm)
                        ' For example pval 20 gives pval2 50. PlungePos_vol 2 with a tool shows
                        ' pval2 divided by the tool's VolumeCoefficient as µL, 1 shows pval2, and
                        ' any other value shows pval.
                        pval2 = 70 - pval       ' increasing pstep increases plunger pos
                        If (Common.CommonSettings.PlungePos_vol = 2) And (Not IsNothing(daltaRa.Commands.CommandBase.ActiveTool)) Then
                            .Pos(6).Text = "plunger µL"
                            .Pos(6).AuxText = Format(pval2 / daltaRa.Commands.CommandBase.ActiveTool.ToolClass.VolumeCoefficient, NumFormat)

                        Else
                            .Pos(6).Text = "plunger pos"
                            If CommonSettings.PlungePos_vol = 1 Then
                                .Pos(6).AuxText = Format(pval2, NumFormat)
                            Else
                                .Pos(6).AuxText = Format(pval, NumFormat)
                            End If
                        End If
                    End With
                    '#########################
                    If IsNothing(wr) Then
                        Return True
                    End If

                    ' The top view is placed from the sampler's mm values, not from the step
                    ' values just parsed.
                    DeckTarget.Move_Topview(Sampler.daltaRaSampler.Instance.mm_X, Sampler.daltaRaSampler.Instance.mm_Y, False)

                    If CommonSettings.ShowGraphics = True Then
                        Move_FrontView(Sampler.daltaRaSampler.Instance.mm_X, Sampler.daltaRaSampler.Instance.mm_Z)
                        MoveFoot(m_Fsteps * Common.SamplerData.FSteps_to_mm, m_Gsteps * Common.SamplerData.FSteps_to_mm)
                        RotateFoot(CInt(m_Rsteps * Common.SamplerData.RSteps_to_degrees))
                        'Handle liquid handling
                        If LHMode = LH_Mode.Aspirate Then
                            If m_Psteps <= TargetSteps Then
                                LHMode = LH_Mode.Normal
                            End If
                            AspirateVolume(AspirateSource, StartPSteps - m_Psteps)
                        ElseIf LHMode = LH_Mode.Dispense Then
                            If m_Psteps >= TargetSteps Then
                                LHMode = LH_Mode.Normal
                            End If
                            DispenseVolume(m_Psteps - StartPSteps)
                        Else
                            ' In Normal or None mode the plunger is redrawn only when the step
                            ' count changed.
                            If Not m_Psteps = TargetSteps Then
                                MovePlunger(CInt(m_Psteps))
                                TargetSteps = m_Psteps
                            End If
                        End If
                    End If
                    '##################################################

                Case Common.EnumGraphicCommandID.MotorSpeed_Updates
                    If IsNothing(wr) Then
                        Return True
                    End If
                    wr.Speeds.Text = arg(0)
                    wr.Speeds.AuxText = arg(1)

                    If arg(1) <> "" Then
                        wr.Speeds.AuxText = String.Format("{0} µL/s", arg(1)) '
                    End If

                Case Common.EnumGraphicCommandID.SetPosition '
                    m_Xsteps = CSng(arg(0))
                    m_Ysteps = CSng(arg(1))
                    m_Zsteps = CSng(arg(2))
                    m_Psteps = CSng(arg(3))
                    m_Fsteps = CSng(arg(4))
                    m_Gsteps = CSng(arg(5))
                    m_Rsteps = CSng(arg(6))

                Case Common.EnumGraphicCommandID.XChangePosition
                    If IsNothing(wr) Or Not tVal = 0 Then
                        Return True
                    End If

                    If (arg(0) = "1") Then
                        wr.pnlXCHANGE.ColorFillSolid = Color.Green
                    ElseIf (arg(0) = "0") Then
                        wr.pnlXCHANGE.ColorFillSolid = Color.Transparent
                    End If

                Case Common.EnumGraphicCommandID.SetMotorSpeeds
                    ' Argument 0 is not used. A value of -1000 leaves that axis speed unchanged.
                    If CSng(arg(1)) <> -1000 Then XSpeed = CSng(arg(1))
                    If CSng(arg(2)) <> -1000 Then YSpeed = CSng(arg(2))
                    If CSng(arg(3)) <> -1000 Then ZSpeed = CSng(arg(3))
                    If CSng(arg(4)) <> -1000 Then FSpeed = CSng(arg(4))
                    If CSng(arg(5)) <> -1000 Then GSpeed = CSng(arg(5))
                    If CSng(arg(6)) <> -1000 Then RSpeed = CSng(arg(6))
                    If CSng(arg(7)) <> -1000 Then PSpeed = CSng(arg(7))

                ' Argument 0 is not used. DoMove does not return until the animation reaches every
                ' target.
                Case Common.EnumGraphicCommandID.SetMotorMoveTargetSteps
                    If IsNothing(wr) Then
                        Return True
                    End If

                    XTarget = CSng(arg(1))
                    YTarget = CSng(arg(2))
                    ZTarget = CSng(arg(3))
                    FTarget = CSng(arg(4))
                    GTarget = CSng(arg(5))
                    RTarget = CSng(arg(6))
                    PTarget = CSng(arg(7))

                    DoMove()

                Case Common.EnumGraphicCommandID.MoveFZ
                    If IsNothing(wr) Then Return True
                    ' Must be stored before MoveFZ, which reads it to choose the axes.
                    FootModeSet = arg(2)
                    MoveFZ(CInt(arg(0)), CInt(arg(1)))

                Case Common.EnumGraphicCommandID.SetWorkingToPosition

                Case Else
                    OpStatus = False

            End Select
        Finally
        End Try
        Return OpStatus

    End Function
    ''' <summary>
    ''' Any exception is logged and the command still counts as handled, so it never reaches later
    ''' handlers.
    ''' </summary>
    Private Function Graphic_TOOL(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal argstring As String = "") As Boolean
        Dim OpStatus As Boolean = True
        Dim arg() As String = Nothing

        If argstring <> "" Then arg = Split(argstring, ",")


        Try
#Region "Toolid"
            Select Case Graphic
                Case Common.EnumGraphicCommandID.HideTools ' Hide Tools
                    If Not CommonSettings.ShowGraphics Then
                        Return True
                    End If


                    If IsNothing(wr) Then Return True
                    wr.HideTools()

                Case Common.EnumGraphicCommandID.ShowTools  ' Show Tools
                    If Not CommonSettings.ShowGraphics Then
                        Return True
                    End If


                    If IsNothing(wr) Then Return True
                    wr.ShowTools()

                Case Common.EnumGraphicCommandID.InstallTool ' Set Tool
                    If Not CommonSettings.ShowGraphics Then
                        Return True
                    End If

                    If IsNothing(wr) Then Return True
                    ' Drawn liquid is cleared before the tool changes.
                    DispenseVolume(-1)
                    ' arg(1) is the serial number and must be in toolList. If it is missing, the
                    ' next line fails and the Catch below handles the command.
                    Dim ToolS As daltaRa.Database.DbTool = toolList.Find(Function(p) p.SerialNo = arg(1))

                    PlungerLength = ToolS.ToolClass.PlungerLength
                    NeedleLength = ToolS.ToolClass.NeedleLength
                    Dim Syr_loc As String = ""
                    If arg.Count > 3 Then Syr_loc = arg(3)

                    wr.EngageTool(ToolS, Syr_loc)

                    ' arg(0) is the tool slot; a negative slot skips wrb.
                    If CInt(arg(0)) > -1 Then wrb.EngageTool(ToolS)

                    ' Records the slot as the active tool index. Only the first two fields are
                    ' read there.
                    Graphic_DATASET(Common.EnumGraphicCommandID.DataSetAdd, String.Format("TOOL,{0},{1}", arg(0), PlungerLength))

                    Dim mmMaxVol As Single = PlungerLength * ToolS.CalibrationCorrectionFactor
                    Dim Divisor As Single = 1
                    Dim Label As String = "µL"


                    wr.pnlPlunger.Visible = False
                    wr.pnlToolBarrel.Visible = False

                    ' The barrel is drawn at 2 pixels per mm of corrected plunger length, plus 10.
                    ' For example a length of 60 with factor 1 gives rds(120) + 10.
                    wr.pnlToolBarrel.Height = SysTools.rds(mmMaxVol * 2) + 10

                    wr.pnlToolBarrel.Top = wr.ZAxis.Height - wr.pnlToolBarrel.Height - SysTools.sn(5)

                    wr.pnlMax.ColorFillSolid = Skin.DeckGraphics.Deck_WhiteSatin

                    ' The bottom of the max marker sits one full length above the barrel bottom,
                    ' and the mid marker sits at half of it.
                    wr.pnlMax.Top = wr.pnlToolBarrel.Top + wr.pnlToolBarrel.Height - SysTools.rds(mmMaxVol * 2) - wr.pnlMax.Height

                    ' Volumes above 999 are shown in mL: 2500 shows as 2.5, with a mid mark of
                    ' 1.25.
                    If ToolS.ToolClass.MaxVolume > 999 Then Divisor = 1000 : Label = "mL"


                    wr.pnlMax.Text = Label & vbNewLine & Math.Round(ToolS.ToolClass.MaxVolume / Divisor, 2).ToString

                    wr.pnlMid.Top = wr.pnlToolBarrel.Top + wr.pnlToolBarrel.Height - SysTools.rds(mmMaxVol) - wr.pnlMid.Height
                    wr.pnlMid.Text = Math.Round(ToolS.ToolClass.MaxVolume / (2 * Divisor), 2).ToString
                    wr.pnlPlunger.Height = wr.pnlToolBarrel.Height
                    wr.pnlPlunger.Top = 0

                    wr.pnlTimer.Top = wr.pnlToolBarrel.Top - wr.pnlTimer.Height - SysTools.sn(5)
                    wr.pnlRemTime.Top = wr.pnlTimer.Top

                    wr.pnlPlunger.Visible = True
                    wr.pnlToolBarrel.Visible = True

                    ' Segment lists still held are released so the next aspiration starts from an
                    ' empty barrel.
                    If Not IsNothing(VolumeSegment) Then
                        For i As Integer = 0 To VolumeSegment.Count - 1
                            VolumeSegment(i) = Nothing
                        Next
                    End If

                Case Common.EnumGraphicCommandID.RemoveTool ' Remove Tool
                    If Not CommonSettings.ShowGraphics Then
                        Return True
                    End If


                    If IsNothing(wr) Then Return True
                    DispenseVolume(-1)
                    wr.DisEngageTool(CInt(arg(0)))

                    wrb.DisEngageTool(CInt(arg(0)))
                    ActiveToolIndex = -1


                Case Common.EnumGraphicCommandID.ToolChangeRemoveTool ' Remove Tool
                    If IsNothing(wr) Then
                        Return True
                    End If

                Case Common.EnumGraphicCommandID.EngageSubTool ' Show Sub Tool
                    If Not CommonSettings.ShowGraphics Then Return True
                    If IsNothing(wr) Then Return True
                    Dim SubToolClass As String = arg(0)
                    wr.EngageSubTool(SubToolClass)

                Case Common.EnumGraphicCommandID.DisengageSubTool ' Hide Sub Tool 
                    If Not CommonSettings.ShowGraphics Then Return True
                    If IsNothing(wr) Then Return True
                    wr.DisEngageSubTool()

                Case Else
                    OpStatus = False
            End Select
#End Region
        Catch ex As Exception
            DebugHelper.WriteException(ex.Message)

            Return True
        End Try
        Return OpStatus
    End Function

    Private Function Graphic_OBJECTGROUPS(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal argstring As String = "") As Boolean
        Dim OpStatus As Boolean = True

        Dim arg() As String = Nothing

        If argstring <> "" Then arg = Split(argstring, ",")


        On Error Resume Next

        Select Case Graphic
            Case Common.EnumGraphicCommandID.TubeNotFound
                If IsNothing(wr) Then Return True
                ' The tube index arrives zero-based and is passed on one-based.
                wr.NotFoundTube(arg(0), CInt(arg(1)) + 1)
            Case Common.EnumGraphicCommandID.TubeHighlight
                If IsNothing(wr) Then Return True
                Dim Gtype As Integer = arg(0)
                Dim Gindex As Integer = arg(1)
                Dim hltube As Integer = arg(2)
                Dim TubeStatus As daltaRa.Common.enum_TubeStatus = CType(arg(3), daltaRa.Common.enum_TubeStatus)
                wr.HighLightTube(Gtype, Gindex, hltube, TubeStatus)

            Case Common.EnumGraphicCommandID.TubeRedraw
                ' Tube status, tube Index

                If IsNothing(wr) Then Return True
                wr.RedrawTubegroup(arg(0))
            Case Common.EnumGraphicCommandID.LidRemoval_MSg ' lid Removal MSG
                FrmDialog.DisplayMessage(arg(0), arg(1))
                FrmDialog.ShowDialog(Active_Form)
            Case Else
                OpStatus = False

        End Select
        Return OpStatus
    End Function

    ''' <summary>
    ''' Aspirate arguments are start steps, target steps and source. Dispense takes the target
    ''' steps. Missing arguments skip statements under On Error Resume Next.
    ''' </summary>
    Public Function Graphic_LIQUIDHANDLING(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal argstring As String = "") As Boolean
        Dim OpStatus As Boolean = True
        Dim arg() As String = Nothing

        If argstring <> "" Then arg = Split(argstring, ",")

        On Error Resume Next

        Select Case Graphic
            Case Common.EnumGraphicCommandID.StopLiquidMove
                ' With mode None, MoveBySteps only moves the plunger picture and does not draw
                ' liquid.
                LHMode = LH_Mode.None

            Case Common.EnumGraphicCommandID.Aspirate ' Aspirate
                If IsNothing(wr) Then Return True
                ' An aspiration still in progress is drawn once with its full volume (start minus
                ' target steps) before its state is replaced.
                If LHMode = LH_Mode.Aspirate Then
                    AspirateVolume(AspirateSource, StartPSteps - TargetSteps)
                End If
                LHMode = LH_Mode.Aspirate
                TargetSteps = CSng(arg(1))
                AspirateSource = arg(2)
                StartPSteps = CSng(arg(0))
                NewSource = True

            Case Common.EnumGraphicCommandID.Dispense ' Dispense
                If IsNothing(wr) Then Return True
                If LHMode = LH_Mode.Dispense Then
                    DispenseVolume(TargetSteps - StartPSteps)
                End If
                LHMode = LH_Mode.Dispense
                TargetSteps = CSng(arg(0))
                ' Dispense is measured from the current plunger steps. The reset makes the first
                ' report produce the full delta.
                StartPSteps = m_Psteps
                prevDispSteps = 0.0
            Case Common.EnumGraphicCommandID.DisplayPauseTimer
                If IsNothing(wr) Then Return True
                If arg.Count = 1 Then
                    wr.DisplayPauseTimer((CBool(arg(0))), 0)
                ElseIf arg.Count = 2 Then
                    wr.DisplayPauseTimer((CBool(arg(0))), CInt(arg(1)))
                End If
            Case Common.EnumGraphicCommandID.ShowTransportAlert

            Case Common.EnumGraphicCommandID.ShowUditCommsMsg

            Case Else
                OpStatus = False
        End Select
        Return OpStatus
    End Function

    ''' <summary>
    ''' A missing calibration form makes these commands count as handled with no effect.
    ''' WriteCalData does not need the form.
    ''' </summary>
    Private Function Graphic_CALIBRATION(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal argstring As String = "") As Boolean
        Dim OpStatus As Boolean = True
        Dim arg() As String = Nothing

        If argstring <> "" Then arg = Split(argstring, ",")

        On Error Resume Next

        Select Case Graphic
            Case Common.EnumGraphicCommandID.CalibrationExit ' Calibration exit
                If IsNothing(cd) Then Return True

                If IsNothing(arg) Then
                    cd.ExitCalib("")
                Else
                    cd.ExitCalib(arg(0))
                End If

            Case Common.EnumGraphicCommandID.WriteCalData ' Calibration Write data
                DeckTarget.XOffset = arg(0)
                DeckTarget.YOffset = arg(1)
            Case Common.EnumGraphicCommandID.CalibrateNewPosition
                If IsNothing(cd) Then Return True
                cd.Write_CalibData(arg(0) + vbCrLf)

            Case Common.EnumGraphicCommandID.WriteText ' Calibration Clear and Write
                If IsNothing(cd) Then Return True
                cd.Display_CalibData()
                cd.Write_CalibData(arg(0) + Environment.NewLine + Environment.NewLine)

            Case Common.EnumGraphicCommandID.Update_cf_cd ' Calibration display
                If IsNothing(cd) Then Return True
                cd.UpdateCalibDisplay(arg(0), arg(1))

            Case Common.EnumGraphicCommandID.DrawCalibDataPanel
                If IsNothing(cd) Then Return True
                cd.DrawCalibDataPanel()
            Case Else
                OpStatus = False
        End Select
        Return OpStatus
    End Function

    ''' <summary>
    ''' Handles messages of the form "text█imagepath". It shows a dialog with the image stretched
    ''' over the centre, and returns True when it did, so the caller does not show a second dialog.
    ''' Only the first two parts of the split are used.
    ''' </summary>
    Private Function CheckIfStirrerMsgThatRequiresImage(ByRef msg As String()) As Boolean
        Const ImageDlmtr = "█" 'Special delimiter used to append the image location path to the message. If the message contains it, the message is split and a dialog with the image is shown.
        If msg(0).Contains(ImageDlmtr) Then
            Dim msg1 As String = msg(0).Split(CChar(ImageDlmtr))(0)
            Dim imageLocationPath As String = msg(0).Split(CChar(ImageDlmtr))(1)
            Dim dlgWIthImage As New FrmDialog
            Dim pnl_DlgWithImage As pnl_SimplePanel = Nothing
            ' Twelve blank lines leave room under the text for the image panel.
            dlgWIthImage.DisplayMessage($"{msg1}{Environment.NewLine}{Environment.NewLine}{Environment.NewLine}{Environment.NewLine}{Environment.NewLine}{Environment.NewLine}{Environment.NewLine}{Environment.NewLine}{Environment.NewLine}{Environment.NewLine}{Environment.NewLine}{Environment.NewLine}", msg(1), Nothing)

            Try
                pnl_DlgWithImage = New pnl_SimplePanel
                With pnl_DlgWithImage
                    .Parent = dlgWIthImage.Dialog
                    Set_SimplePanel_New(pnl_DlgWithImage)
                    ' The panel covers 15% to 85% of the dialog width and 26% to 81% of its
                    ' height.
                    .Left = CInt(dlgWIthImage.Width * 0.15)
                    .Top = CInt(dlgWIthImage.Height * 0.26)
                    .Height = CInt(dlgWIthImage.Height * 0.55)
                    .Width = CInt(dlgWIthImage.Width * 0.7)
                    .BackgroundImageLayout = ImageLayout.Stretch
                    ' If the image fails to load, the error is logged and the dialog is still
                    ' shown without it. Image.FromFile keeps the file locked until the image is
                    ' disposed.
                    .BackgroundImage = Image.FromFile(imageLocationPath)
                    .BringToFront()
                End With
            Catch ex As Exception
                DebugHelper.WriteDebugError(ex)
            End Try

            msg(0) = msg1 'so that regex can be applied
            dlgWIthImage.ShowDialog(Active_Form)
            If Not IsNothing(pnl_DlgWithImage) AndAlso Not IsNothing(pnl_DlgWithImage.BackgroundImage) Then pnl_DlgWithImage.BackgroundImage.Dispose()
            dlgWIthImage.Dispose()
            dlgWIthImage = Nothing
            Return True
        End If
        Return False
    End Function
    Private Function Graphic_DISPLAY(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal argstring As String = "") As Boolean
        Dim OpStatus As Boolean = True
        Dim arg() As String = Nothing
        'split argstring to an array
        If argstring <> "" Then arg = Split(argstring, ",")

        On Error Resume Next

        Select Case Graphic
            Case Common.EnumGraphicCommandID.AllowHeaderBtn
                If IsNothing(cd) Then Return True
                If arg(0) <> String.Empty Then
                    cd.EnableHeaderButtons(arg(0).ToBoolean)
                End If

                Return OpStatus

            Case Common.EnumGraphicCommandID.RunTimerControl
                If IsNothing(wr) Then Return True

                Dim result As Workflow_Run_2.enumTimeClock
                ' An unknown name leaves result at the enum's default value.
                [Enum].TryParse(arg(0), result)
                wr.RunTime_Clock(result)

                Return OpStatus


            Case Common.EnumGraphicCommandID.PromptMessage
                ' Split on "|" rather than comma, so prompt text may contain commas. Without a run
                ' form the prompt becomes a modal dialog.
                arg = Split(argstring, "|")
                If IsNothing(wr) Then
                    FrmDialog.DisplayMessage(arg(0), "Continue", Nothing, , , arg(1), True)
                    FrmDialog.ShowDialog(Active_Form)
                Else
                    wr.ShowPrompt(arg(0), arg(1))
                End If

                Return OpStatus

            Case Common.EnumGraphicCommandID.SEND_EMAIL
                ' The Send Email task's message, whole; it names no address, so it goes to the
                ' sender the mail settings name.
                daltaRa.Connectivity.Emailer.SendEmail("Message from daltaRa System", argstring)

            Case Common.EnumGraphicCommandID.ShowStirrerMsg
                ' The wait display is hidden before the stirrer message is shown.
                SysTools.WaitDisplay()

                If Not CheckIfStirrerMsgThatRequiresImage(arg) Then
                    ShowMsg(arg, True)
                End If

            Case Common.EnumGraphicCommandID.UpdateSplashScreen
                SetSplashScreenDescriptionText(arg)

            Case Common.EnumGraphicCommandID.ShowNvramDlg
                ShowMsg(arg, False)

            Case Common.EnumGraphicCommandID.PopupMessage
                ' The message, then its reply buttons; the reply comes back through Msg.
                ShowMsg(arg, True)

            Case Common.EnumGraphicCommandID.SignMessage
                ' The conformance result is passed back through Msg.dialogMessage.
                If CanSign(Deck_Tools.GetParentForm) Then
                    Dim t As daltaRa.Database.DbTool = SysData.UofW.Tools.GetSingle(arg(0))

                    If Deck_Tools.EnableToolConformance(t, False, Deck_Tools.GetParentForm, "ENABLE") Then
                        Msg.dialogMessage = "TOOL CONFORMANCE CHECK SUCCESSFUL"


                    Else
                        Msg.dialogMessage = "CANCEL"
                    End If

                End If

                Return OpStatus

            Case Common.EnumGraphicCommandID.WaitMessage
                If arg(0) = "0" Then 'Hide WaitMsg
                    SysTools.WaitDisplay()
                Else
                    ' Anything other than "0" needs 2 or 3 arguments. A single argument shows
                    ' nothing.
                    If arg.Length = 2 Then
                        SysTools.WaitDisplay(Nothing, True, arg(1))
                    ElseIf arg.Length = 3 Then
                        SysTools.WaitDisplay(Nothing, True, arg(1), arg(2))
                    End If
                End If



            Case Common.EnumGraphicCommandID.StatusUpdate
                'arg(0) = Busystop,Cycles Completed,time,AirErrorMessage
                If IsNothing(wr) Then
                    Return True
                End If
                If arg(5) Is Nothing Then
                    wr.ShowMsg(arg(0), arg(1), arg(2), arg(3), arg(4), 0)
                Else
                    wr.ShowMsg(arg(0), arg(1), arg(2), arg(3), arg(4), arg(5))
                End If


            Case Common.EnumGraphicCommandID.RunOnMsg

                Dim DialogMsg_1 As String = ""
                Dim ShowForm As Boolean = False
                Dim hTask As Boolean = False
                ' Static, so a later RunOnMsg with arg(1) false can close the dialog an earlier
                ' call opened.
                Static ScanWait As FrmDialog = Nothing

                If Not IsNothing(arg(0)) Then
                    ShowForm = arg(1).ToBoolean
                End If

                If Not ShowForm And Not IsNothing(ScanWait) Then
                    ScanWait.Hide()
                    ScanWait.Close()
                    ScanWait.Dispose()
                    ScanWait = Nothing
                End If
                If Not IsNothing(arg(1)) Then
                    DialogMsg_1 = arg(0)
                End If
                If Not IsNothing(arg(2)) Then
                    hTask = arg(2).ToBoolean
                End If

                If Not ShowForm Then Return OpStatus
                ScanWait = New FrmDialog
                ScanWait.ShowCommsMsg(arg(0), 5000)
                ScanWait.Show()

            Case Common.EnumGraphicCommandID.ShowPause
                ' Pause display is only shown on the form named "Workflow_Run_2".
                If IsNothing(wr) Or Not wr.Name = "Workflow_Run_2" Then
                    Return True
                End If
                wr.ShowPause(arg(0).ToBoolean, False)

            Case Common.EnumGraphicCommandID.ShowPauseWait
                If IsNothing(wr) Or Not wr.Name = "Workflow_Run_2" Then
                    Return True
                End If
                wr.ShowPauseWait(arg(0).ToBoolean)
            Case Common.EnumGraphicCommandID.StatusMessageDetails
                If IsNothing(wr) OrElse IsNothing(wr.pnlStatusDetails) Then
                    Return True
                End If
                wr.pnlStatusDetails.Text = arg(0)
                wr.pnlStatusDetails.Update()
            Case Common.EnumGraphicCommandID.Reset_Group
                If IsNothing(wr) Then
                    Return True
                End If

                wr.ResetGroups()

            Case Common.EnumGraphicCommandID.CyclesDisplayPath ' CyclesDisplayPath
                If IsNothing(wr) Then
                    Return True
                End If
                wr.pnlCycles.AuxText = arg(0)

            Case Common.EnumGraphicCommandID.CumulativeTimeSelection
                If IsNothing(wr) Then
                    Return True
                End If
                ' 0 or missing selects False and 1 selects True; other values make no call.
                If IsNothing(arg(0)) OrElse CInt(arg(0)) = 0 Then
                    wr.Update_WF_times(False)
                ElseIf CInt(arg(0)) = 1 Then
                    wr.Update_WF_times(True)
                End If
            Case Common.EnumGraphicCommandID.CheckConnectTEST 'checking whether wifi connection is there
                Header_New.CheckConnection()

            Case Common.EnumGraphicCommandID.NoTool
                Return True

            Case Common.EnumGraphicCommandID.Email_Recipients

                ' Rebuilds the lock screen only while the current user is locked.
                If (daltaRa.Common.ActiveSession.User.IsLocked) Then
                    guiLock.CleanupLockControls()
                    guiLock = New GUILock()
                    guiLock.RecreateLockScreen(100)
                End If

                Return True

            Case Common.EnumGraphicCommandID.GetHelp
                Dim F_Help As New frmHelp
                If arg(0) <> "" Then
                    F_Help.LoadForm(arg(0), Declarations.enumHelpType.Normal)
                Else
                    F_Help.LoadForm("Not Available", Declarations.enumHelpType.Normal)
                End If


                F_Help.ShowDialog()
                F_Help.Dispose()

            Case Common.EnumGraphicCommandID.StirrerBypass
                ' StirrerBypass takes a flag and four integers. MixerBypass below takes one
                ' argument or three.
                If Not IsNothing(BaseDeckForm) Then
                    BaseDeckForm.ShowStirrerMsg(CBool(arg(0)), CInt(arg(1)), CInt(arg(2)), CInt(arg(3)), CInt(arg(4)))
                End If


            Case Common.EnumGraphicCommandID.MixerBypass
                If Not IsNothing(BaseDeckForm) Then
                    If arg.Count = 1 Then
                        BaseDeckForm.ShowVortexMixerMsg(arg(0))
                    Else
                        BaseDeckForm.ShowVortexMixerMsg(arg(0), arg(1), CInt(arg(2)))
                    End If


                End If
            Case Common.EnumGraphicCommandID.UpdateWashPumpON
                If IsNothing(wr) Then
                    Return True
                End If
                wr.WashPumpON(arg(0), arg(1), arg(2), arg(3))
            Case Common.EnumGraphicCommandID.UpdateWashPumpTimer
                If IsNothing(wr) Then
                    Return True
                End If
                wr.WashPumpTimer(arg(0), arg(1), arg(2), arg(3))
            Case Common.EnumGraphicCommandID.HighlightRackForWF
                If IsNothing(wr) Then
                    Return True
                End If
                If IsNothing(arg) Then
                    Return True
                End If

                ' Each argument is drawn as a rack, then the tube positions are redrawn once.
                For i As Integer = 0 To arg.Length - 1
                    wr.DrawRack(arg(i))
                Next

                wr.DrawWFTubePositions(False)
            Case Common.EnumGraphicCommandID.SetSystemLogoColor
                Dim logoColor As Common.SamplerData.LEDColors
                ' An unmatched colour name keeps the enum's zero value. arg(1) equal to "true", in
                ' any case, is passed as True.
                logoColor = New Common.SamplerData.LEDColors()

                Select Case arg(0).ToLower
                    Case "green"
                        logoColor = Common.SamplerData.LEDColors.Green
                    Case "red"
                        logoColor = Common.SamplerData.LEDColors.Red
                    Case "blue"
                        logoColor = Common.SamplerData.LEDColors.Blue
                End Select

                wr.SetInstrumentLogoColor(logoColor, arg(1).ToLower = "true")
            Case Else
                OpStatus = False
        End Select
        Return OpStatus
    End Function

    ''' <summary>
    ''' Shows the splash screen with arg(0) as its description.
    ''' </summary>
    Private Sub SetSplashScreenDescriptionText(ByVal arg As String())
        SplashScreen1.ProcessDescription.Text = arg(0)
        SplashScreen1.Refresh()
        SplashScreen1.Show()
    End Sub

    Private Function Graphic_ACCESSORIES(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal argstring As String = "") As Boolean
        Dim OpStatus As Boolean = True
        Dim arg() As String = Nothing

        If argstring <> "" Then
            arg = Split(argstring, ",")
        End If

        On Error Resume Next

        Select Case Graphic
            Case Common.EnumGraphicCommandID.DisplayVacuum
                If IsNothing(wr) Then
                    Return True
                End If
                wr.DisplayVacuum(CBool(arg(0)), CSng(arg(1)))
                Return OpStatus

            Case Common.EnumGraphicCommandID.DisplayManifoldMode
                If IsNothing(wr) Then
                    Return True
                End If
                wr.DisplayManifoldMode(CInt(arg(0)))
                Return OpStatus

            Case Common.EnumGraphicCommandID.DisplayRackTemp
                If IsNothing(wr) Then
                    Return True
                End If
                wr.DisplayRackTemp(CSng(arg(0)))
                Return OpStatus

            Case Common.EnumGraphicCommandID.DisplayTempData
                If IsNothing(wr) Then
                    Return True
                End If
                If Not IsNothing(arg(1)) Then
                    wr.DisplayTempData(CInt(arg(0)), arg(1))
                Else
                    wr.DisplayTempData(-1, Nothing)
                End If
                Return OpStatus

            Case Common.EnumGraphicCommandID.ProbePlunger
                DisplayProbePlunger(arg(0), CInt(arg(1)), CInt(arg(2)))
                Return OpStatus

            Case Common.EnumGraphicCommandID.ShowAccessories, Common.EnumGraphicCommandID.OpenConfigureAccessories
                daltaRa.PresentationLayer.Models.AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Accessories.ToString)
                Dim AccForm As New Deck_Accessories
                AccForm.LoadForm()
                AccForm.ShowDialog()
                Return OpStatus

            Case Else
                OpStatus = False
        End Select
        Return OpStatus
    End Function

    ''' <summary>
    ''' The argument count picks the dialog form. One empty argument closes the message, and one
    ''' non-empty argument is shown with "OK" in the second position. Arguments 3 and 4 must be
    ''' integers. More than five arguments uses DisplayMessage_Run with the first two swapped.
    ''' </summary>
    Private Sub ShowMsg(ByVal Arg As String(), ByVal hideWaitdisplay As Boolean)

        Dim frm As New FrmDialog

        If Arg.Length = 1 Then
            If Arg(0) = "" Then
                frm.CloseMessage()
            Else
                frm.DisplayMessage(Arg(0), "OK", Nothing, , , , hideWaitdisplay)
            End If

        ElseIf Arg.Length = 2 Then
            frm.DisplayMessage(Arg(0), Arg(1), Nothing, , , , hideWaitdisplay)
        ElseIf Arg.Length = 3 Then
            frm.DisplayMessage(Arg(0), Arg(1), Nothing, Arg(2), , , hideWaitdisplay)
        ElseIf Arg.Length = 4 Then
            frm.DisplayMessage(Arg(0), Arg(1), Nothing, Arg(2), CInt(Arg(3)), , hideWaitdisplay)
        ElseIf Arg.Length = 5 Then
            frm.DisplayMessage(Arg(0), Arg(1), Nothing, Arg(2), CInt(Arg(3)), CInt(Arg(4)), hideWaitdisplay)
        Else
            frm.DisplayMessage_Run(Arg(1), Arg(0))
        End If

        ' Modal; the dialog is disposed once it closes.
        frm.ShowDialog(Active_Form)
        frm.Dispose()
        frm = Nothing

    End Sub

    Private Function Graphic_SCANS(ByVal Graphic As daltaRa.Common.EnumGraphicCommandID, Optional ByVal argstring As String = "") As Boolean
        Dim OpStatus As Boolean = True
        Dim arg() As String = Nothing
        If argstring <> "" Then arg = Split(argstring, ",")

        On Error Resume Next

        Select Case Graphic

            Case Common.EnumGraphicCommandID.Scan_abort_button
                'Enable/Disable Scan Abort Button
                If IsNothing(dscan) Then Return True
                ' 1 enables the abort button and 0 disables it; any other value leaves it
                ' unchanged.
                If CInt(arg(0)) = 1 Then
                    dscan.but_Menu(0).Enabled = True
                ElseIf CInt(arg(0)) = 0 Then
                    dscan.but_Menu(0).Enabled = False
                End If

            Case Common.EnumGraphicCommandID.ScanRack
                If IsNothing(dscan) Then Return True
                dscan.Loadform(dscan, Declarations.RegType.Racks, , Deck_Scan.Checking.NoChecking, , , False)
                dscan.ShowDialog(wr)
            Case Common.EnumGraphicCommandID.ScanTool
                If IsNothing(dscan) Then Return True
                dscan.Loadform(dscan, Declarations.RegType.Tools, , Deck_Scan.Checking.NoChecking, , , False)
                dscan.ShowDialog(wr)

            Case Common.EnumGraphicCommandID.RackIDByBar
                ' Does not check dscan. Under On Error Resume Next a missing form makes this a
                ' no-op, and so does any count other than 3 or 4.
                If arg.Count = 3 Then
                    dscan.AddRackID(arg(0), arg(1), arg(2))
                ElseIf arg.Count = 4 Then
                    dscan.AddRackID(arg(0), arg(1), arg(2), arg(3))
                End If

            Case Common.EnumGraphicCommandID.ToolIDByBar
                If IsNothing(dscan) Then Return True
                ' The tool id comes from arg(0) and is passed third. A missing arg(3) is sent as
                ' 0.
                If arg.Count > 3 Then
                    dscan.AddToolID(arg(1), arg(2), CInt(arg(0)), CInt(arg(3))) 'toolidbyBar
                Else
                    dscan.AddToolID(arg(1), arg(2), CInt(arg(0)), 0)
                End If

            Case Common.EnumGraphicCommandID.RegisterTube, Common.EnumGraphicCommandID.AddPlaceholderToList_14
                ' Register tube
                '<Message>,<Registration box>, Scan id # 
                If IsNothing(dscan) Then Return True

                ' The registration form opens only when arg(2) names a known tool class.
                Dim thisTools As daltaRa.Database.DbToolClass = SysData.UofW.ToolClasses.GetSingle(arg(2))

                If Not IsNothing(thisTools) Then

                    Dim NewToolForm As New Deck_Register
                    NewToolForm.LoadForm(Declarations.RegType.Tools, CInt(arg(0)), arg(1), arg(2))
                    NewToolForm.ShowDialog(dscan)
                    NewToolForm.Dispose()

                    NewToolForm = Nothing
                End If

            Case Common.EnumGraphicCommandID.RegisterTest, Common.EnumGraphicCommandID.LockToWorkflow_15
                ToolEditor.RegisterGenericTool(arg(0), arg(1))

            Case Common.EnumGraphicCommandID.ScanAbort
                dscan.ScanFailed()
            Case Else
                OpStatus = False

        End Select
        Return OpStatus
    End Function

    ''' <summary>
    ''' Scrolls the task strip so the named task is centred in its holder. An unknown name selects
    ''' task 0, which scrolls to the top.
    ''' </summary>
    Public Sub ScrollTasks(ByVal Var1 As String, ByVal Var2 As String)

        If IsNothing(wr) OrElse IsNothing(wr.TaskScroller) Then
            Return
        End If

        Dim TName As String = Var1

        Dim X As Integer
        Dim ThisTask As Integer
        Dim FinalVar As Integer
        Dim TopVar As Integer = wr.TaskScroller.Top
        Dim ScrollSpeed As Integer = 1
        Dim change As Integer

        If Not IsNothing(wr.ButWFTask) Then
            For j As Integer = 0 To wr.ButWFTask.Length - 1
                If wr.ButWFTask(j).Name = TName Then
                    ThisTask = j
                    Exit For
                End If
            Next

            '################################

            With wr.ButWFTask(ThisTask)
                ' Only the Pre|Task and Post|Task buttons get a status label.
                If .Name = "Pre|Task" Then .AuxText = "Starting up: " & Var2 Else If .Name = "Post|Task" Then .AuxText = "Shutting down: " & Var2
            End With
        End If
        'Bbox (Task)
        '########################################

        Dim BoxHeight As Integer = 0
        BoxHeight = (wr.pnlTaskHolder.Height - wr.ButWFTask(0).Height) * 0.5

        Dim Temptop As Single = wr.ButWFTask(ThisTask).Top

        If ThisTask = 0 Then
            FinalVar = 0
        Else
            ' Example: holder 300, button 60 and button Top 400 give a BoxHeight of 120 and a
            ' FinalVar of -280.
            FinalVar = CInt(-1 * Temptop) + BoxHeight
        End If

        ' The step is a hundredth of the distance, but at least 5: a 280-pixel move steps by 5 and
        ' a 1200-pixel move by 12.
        change = CInt(Math.Abs(TopVar - (FinalVar)) / 100)
        If change < 5 Then change = 5

        If TopVar = FinalVar Then Exit Sub

        If TopVar > FinalVar Then
            ScrollSpeed = (-1 * change)
        Else
            ScrollSpeed = change
        End If

        For X = TopVar To FinalVar Step ScrollSpeed
            wr.TaskScroller.Top = X
            wr.pnlTaskHolder.Refresh()

        Next X
        ' Lands exactly on the target when the step does not divide the distance.
        wr.TaskScroller.Top = FinalVar
        wr.pnlTaskHolder.Refresh()
    End Sub

    ''' <summary>
    ''' Like ScrollTasks, but it matches on TagEx, moves one pixel per repaint, and puts Var2 plus
    ''' ":" on the button. "" or "NoTool" selects tool 0.
    ''' </summary>
    Public Sub ScrollTools(ByVal Var1 As String, ByVal Var2 As String)

        If IsNothing(wr) OrElse IsNothing(wr.TaskScroller) Then
            Return
        End If

        Dim TName As String = Var1

        Dim X As Integer
        Dim ThisTool As Integer
        Dim FinalVar As Integer
        Dim TopVar As Integer = wr.ToolScroller.Top
        Dim ScrollSpeed As Integer
        Dim change As Integer = 1

        If Not IsNothing(wr.ButWFTool) Then

            If TName = "" Or TName = "NoTool" Then
                ThisTool = 0
            Else
                For j As Integer = 0 To wr.ButWFTool.Length - 1
                    If CStr(wr.ButWFTool(j).TagEx) = TName Then
                        ThisTool = j
                        Exit For
                    End If
                Next
            End If

        End If

        '################################
        'Bbox (Task)
        '########################################

        If Var2 <> String.Empty Then Var2 &= ":"

        Dim BoxHeight As Integer = 0
        If Not IsNothing(wr.ButWFTool) Then
            BoxHeight = (wr.pnlToolHolder.Height - wr.ButWFTool(0).Height) * 0.5
        End If

        Dim Temptop As Single = 0
        If Not IsNothing(wr.ButWFTool) Then
            Temptop = wr.ButWFTool(ThisTool).Top
            wr.ButWFTool(ThisTool).Text = Var2
        End If
        If ThisTool = 0 Then
            FinalVar = 0
        Else
            FinalVar = CInt(-1 * Temptop) + BoxHeight
        End If


        If TopVar = FinalVar Then Exit Sub

        If TopVar > FinalVar Then
            ScrollSpeed = (-1 * change)
        Else
            ScrollSpeed = change
        End If

        For X = TopVar To FinalVar Step ScrollSpeed
            wr.ToolScroller.Top = X : wr.pnlToolHolder.Refresh()
        Next X
        wr.ToolScroller.Top = FinalVar : wr.pnlToolHolder.Refresh()
    End Sub

    ''' <summary>
    ''' Animates all axes from their current mm values toward the targets: position = start +
    ''' direction × speed × elapsed seconds, clamped at the target. An axis with target -1000 or
    ''' speed 0 does not move. The loop ends on the first pass in which no axis moved.
    ''' </summary>
    Public Sub DoMove()

        'geometric converstion x = 300 - ((172 / 4000) * fsteps)
        Dim OldX As Single = Sampler.daltaRaSampler.Instance.mm_X
        Dim OldY As Single = Sampler.daltaRaSampler.Instance.mm_Y
        Dim oldZ As Single = Sampler.daltaRaSampler.Instance.mm_Z
        Dim oldF As Single = Sampler.daltaRaSampler.Instance.mm_F
        Dim oldG As Single = Sampler.daltaRaSampler.Instance.mm_G
        Dim oldR As Single = Sampler.daltaRaSampler.Instance.mm_R
        Dim oldP As Single = Sampler.daltaRaSampler.Instance.mm_P

        Dim XDir As Integer = 1
        Dim YDir As Integer = 1
        Dim ZDir As Integer = 1
        Dim FDir As Integer = 1
        Dim GDir As Integer = 1
        Dim RDir As Integer = 1
        Dim PDir As Integer = 1

        If XTarget < OldX Then XDir = -1
        If YTarget < OldY Then YDir = -1
        If ZTarget < oldZ Then ZDir = -1
        If FTarget < oldF Then FDir = -1
        If GTarget < oldG Then GDir = -1
        If RTarget < oldR Then RDir = -1
        If PTarget < oldP Then PDir = -1

        Dim watch As Stopwatch = New Stopwatch()
        Dim TopMoveFlag As Boolean = False
        Dim FrontMoveFlag As Boolean = False
        Dim msg As String = Nothing

        watch.Start()

        ' The loop runs on the calling thread until every axis arrives. Repainting happens only
        ' through the Refresh and Update calls made while drawing.
        Do

            msg = String.Empty
            TopMoveFlag = False
            FrontMoveFlag = False

            'X Y Z F G R P
            If XTarget <> -1000 And X <> XTarget And XSpeed <> 0 Then
                ' Example: start 100, target 160, speed 40 per second gives 140 after 1 s. At 1.5
                ' s the value reaches 160 and is set exactly to the target, which stops the axis.
                X = CInt(OldX + XDir * ((watch.ElapsedMilliseconds / 1000) * XSpeed))
                TopMoveFlag = True
                msg &= "X "
                FrontMoveFlag = True
                If (XDir = -1 And Common.Compare.IsLessThan(X, XTarget)) Or (XDir = 1 And Common.Compare.IsGreaterThan(X, XTarget)) Then X = XTarget
            Else
                msg &= "_ "
            End If


            If YTarget <> -1000 And Y <> YTarget And YSpeed <> 0 Then

                Y = CInt(OldY + YDir * ((watch.ElapsedMilliseconds / 1000) * YSpeed))
                TopMoveFlag = True
                msg &= "Y "
                If (YDir = -1 And Common.Compare.IsLessThan(Y, YTarget)) Or (YDir = 1 And Common.Compare.IsGreaterThan(Y, YTarget)) Then Y = YTarget
            Else
                msg &= "_ "
            End If

            If ZTarget <> -1000 And Z <> ZTarget And ZSpeed <> 0 Then
                Z = CInt(oldZ + ZDir * ((watch.ElapsedMilliseconds / 1000) * ZSpeed))
                FrontMoveFlag = True
                msg &= "Z "
                If (ZDir = -1 And Common.Compare.IsLessThan(Z, ZTarget)) Or (ZDir = 1 And Common.Compare.IsGreaterThan(Z, ZTarget)) Then Z = ZTarget
            Else
                msg &= "_ "
            End If


            If FTarget <> -1000 And F <> FTarget And FSpeed <> 0 Then
                F = CInt(oldF + FDir * ((watch.ElapsedMilliseconds / 1000) * FSpeed))
                FrontMoveFlag = True
                msg &= "F "
                If (FDir = -1 And Common.Compare.IsLessThan(F, FTarget)) Or (FDir = 1 And Common.Compare.IsGreaterThan(F, FTarget)) Then F = FTarget
            Else
                msg &= "_ "
            End If

            If GTarget <> -1000 And G <> GTarget And GSpeed <> 0 Then
                G = CInt(oldG + GDir * ((watch.ElapsedMilliseconds / 1000) * GSpeed))
                FrontMoveFlag = True
                msg &= "G "
                If (GDir = -1 And Common.Compare.IsLessThan(G, GTarget)) Or (GDir = 1 And Common.Compare.IsGreaterThan(G, GTarget)) Then G = GTarget
            Else
                msg &= "_ "
            End If

            If RTarget <> -1000 And R <> CInt(RTarget) And RSpeed <> 0 Then
                R = oldR + RDir * ((watch.ElapsedMilliseconds / 1000) * RSpeed)
                FrontMoveFlag = True
                msg &= "R "
                If (RDir = -1 And Common.Compare.IsLessThan(R, RTarget)) Or (RDir = 1 And Common.Compare.IsGreaterThan(R, RTarget)) Then R = RTarget
            Else
                msg &= "_ "
            End If

            If PTarget <> -1000 And P <> CInt(PTarget) And PSpeed <> 0 Then
                P = oldP + PDir * ((watch.ElapsedMilliseconds / 1000) * PSpeed)
                FrontMoveFlag = True
                msg &= "P "
                If (PDir = -1 And Common.Compare.IsLessThan(P, PTarget)) Or (PDir = 1 And Common.Compare.IsGreaterThan(P, PTarget)) Then P = PTarget
            Else
                msg &= "_ "
            End If

            ' Shows one letter per moving axis in X Y Z F G R P order, and "_" for each idle one.
            wr.MyMotors.Text = msg


            ' The front view is redrawn when any of X, Z, F, G, R or P moved, and the top view
            ' only when X or Y moved.
            If FrontMoveFlag Then
                Move_FrontView(X, Z)
                MoveFoot(F, G)
                RotateFoot(R)
                MovePlunger(P)

            End If


            If TopMoveFlag Then
                DeckTarget.Move_Topview(X, Y)
            End If

        Loop Until Not (FrontMoveFlag Or TopMoveFlag)

    End Sub

    ''' <summary>
    ''' Moves the foot by FZ while moving Z by -FZ: FootModeSet 0 moves F, 1 moves G, 2 moves both.
    ''' Example: Z 50, F 10 and FZ 5 give Z 45 and F 15. Every other axis target is -1000, so those
    ''' axes stay put.
    ''' </summary>
    Public Sub MoveFZ(ByVal FZ As Single, ByVal FZSpeed As Single)

        If IsNothing(wr) Then Exit Sub
        FSpeed = FZSpeed
        GSpeed = FZSpeed
        ZSpeed = FZSpeed
        XTarget = -1000
        YTarget = -1000
        ZTarget = -1000
        FTarget = -1000
        GTarget = -1000
        RTarget = -1000
        PTarget = -1000

        Dim OldZ As Single = Sampler.daltaRaSampler.Instance.mm_Z
        Dim OldF As Single = Sampler.daltaRaSampler.Instance.mm_F
        Dim OldG As Single = Sampler.daltaRaSampler.Instance.mm_G

        ' A FootModeSet outside 0 to 2 leaves every target at -1000, so DoMove finishes after one
        ' pass without moving.
        Select Case FootModeSet
            Case 0
                FTarget = OldF + FZ
                ZTarget = OldZ - FZ
            Case 2
                FTarget = OldF + FZ
                GTarget = OldG + FZ
                ZTarget = OldZ - FZ
            Case 1
                GTarget = OldG + FZ
                ZTarget = OldZ - FZ
        End Select
        DoMove()
    End Sub

    ''' <summary>
    ''' The foot offset is g - f. The drive panel grows when the foot would extend past the drive
    ''' plus the active tool, and shrinks back otherwise.
    ''' </summary>
    Public Sub MoveFoot(ByVal f As Single, ByVal g As Single)
        If IsNothing(wr) Then Exit Sub
        Try

            wr.pnlpDrive.pFootoffset = -1 * (f - g)
            If f <> wr.footPos Then

                With wr.pnlpDrive
                    ' Example: f = 10 places the foot at rds(107.5).
                    .FootDriveTop = SysTools.rds(93.5 + f + 4)

                    If .FootDriveTop + .FootDriveHeight > wr.pDrive.Height + wr.pnlActiveTool.Height Then
                        wr.pnlpDrive.Height = .FootDriveTop + .FootDriveHeight
                    Else
                        wr.pnlpDrive.Height = wr.pDrive.Height + wr.pnlActiveTool.Height
                    End If

                    wr.footPos = f
                End With
            End If
            If g <> wr.pfootPos Then
                wr.pfootPos = g
            End If

            wr.pnlpDrive.Refresh()
        Finally

        End Try


    End Sub

    Public Sub RotateFoot(ByVal r As Integer)
        If IsNothing(wr) Then Exit Sub

        With wr
            .pnlpDrive.FootRotation = r

            .pDrive.Invalidate()
            .pnlpDrive.Refresh()
        End With
    End Sub

    ''' <summary>
    ''' The plunger top is barrel height - rds((13780 - pSteps) / mm_to_PSteps × 2) - plunger
    ''' height, capped at 0. At 13780 steps the middle term is 0.
    ''' </summary>
    Public Sub MovePlunger(ByVal pSteps As Integer)
        If IsNothing(wr) Then Exit Sub

        With wr
            Dim newTop As Integer

            newTop = .pnlToolBarrel.Height - SysTools.rds(((13780 - pSteps) / Common.SamplerData.mm_to_PSteps * 2)) - .pnlPlunger.Height

            If newTop > 0 Then newTop = 0

            .pnlPlunger.Top = newTop

            .pnlToolBarrel.Update()
            .pnlToolBarrel.Visible = True
        End With
    End Sub

    ''' <summary>
    ''' Moves larger than 10 offset units on either axis are drawn in 10 equal steps, each adding
    ''' one tenth of the distance. Smaller moves jump straight to the target. forceMove redraws even
    ''' when the position is unchanged.
    ''' </summary>
    Public Sub Move_FrontView(ByVal X As Single, ByVal z As Single, Optional ByVal forceMove As Boolean = False)
        With wr
            If X <> gRun.pDrive_PosX Or z <> gRun.pDrive_PosZ Or forceMove Then
                Dim segSize As Integer = 10
                Dim xOffSet As Integer = CInt(SysTools.rds(X - gRun.pDrive_PosX) / segSize)
                Dim zOffset As Integer = CInt(SysTools.rds(z - gRun.pDrive_PosZ) / segSize)
                Dim xMod As Integer = CInt(.pnlpDrive.Width / 2 - .pDrive.Width / 2)
                If Math.Abs(xOffSet) > segSize Or Math.Abs(zOffset) > segSize Then

                    For i As Integer = 1 To segSize
                        .pnlpDrive.Visible = False
                        .ZAxis.Visible = False
                        .pnlpDrive.Left = CInt((gRun.Deck_XZero + SysTools.rds(gRun.pDrive_PosX) + (i * xOffSet)) - .pnlpDrive.Width / 2)
                        .pnlpDrive.Top = (gRun.ZeroPosition_Z + SysTools.rds(gRun.pDrive_PosZ) + (i * zOffset)) - .pDrive.Height
                        .pnlYZAxis.Left = .pnlpDrive.Left - .pnlYZAxis.Width + xMod - SysTools.sd(1)

                        .pnlpDrive.Visible = True
                        .ZAxis.Visible = True

                        .Update()

                    Next
                Else
                    .pnlpDrive.Visible = False
                    .ZAxis.Visible = False
                    .pnlpDrive.Left = gRun.Deck_XZero + SysTools.rds(X) - CInt(.pnlpDrive.Width / 2)
                    .pnlpDrive.Top = (gRun.ZeroPosition_Z + SysTools.rds(z)) - .pDrive.Height
                    .pnlYZAxis.Left = .pnlpDrive.Left - .pnlYZAxis.Width + xMod - SysTools.sd(1)
                    .pnlpDrive.Visible = True

                    .ZAxis.Visible = True

                    .Update()
                End If

                ' The stored position is compared on the next call to skip redraws when nothing
                ' moved.
                gRun.pDrive_PosX = X
                gRun.pDrive_PosZ = z
            End If
        End With
    End Sub
    ''' <summary>
    ''' Uses a fixed scale of 100 steps per mm. Types starting "ASP" or "DISP", in any case, are
    ''' drawn; any other type is ignored.
    ''' </summary>
    Public Sub DisplayProbePlunger(ByVal type As String, ByVal SourceGroup As Integer, ByVal absoluteSteps As Integer)
        '### Liquid Aspiration/Dispense process is always started at a position where the plunger is "empty".  Aspirate/Dispense adds/subtracts ###
        '### volume to the existing amount inside the plunger according to the movement/position difference between the last/current steps.  ###
        Dim NOP As Single = 100

        If type.ToUpper.StartsWith("ASP") Then
            AspirateVolume(CStr(SourceGroup), absoluteSteps, 1, NOP)

        ElseIf type.ToUpper.StartsWith("DISP") Then
            DispenseVolume(absoluteSteps, NOP)
        End If
    End Sub
    ''' <summary>
    ''' Draws aspirated liquid as stacked coloured boxes in the barrel. Air always starts its own
    ''' segment. Liquid after air, or in an empty barrel, starts a new segment. A different liquid
    ''' directly after liquid adds a band inside the current segment.
    ''' </summary>
    Public Sub AspirateVolume(ByVal Source As String, ByVal AspVolSteps As Single, Optional ByVal repeats As Integer = 1, Optional ByVal mmToPSteps As Single = -1)
        ' Static, so a source text that matches no case keeps the group from the previous call.
        Static SourceGroup As Integer
        Dim newSegment As Boolean
        Dim GradientColor As Drawing.Color

        ' With a tool active, drawing only happens for tool types whose first "_" part is "LH" or
        ' starts with "X". With no active tool it always draws.
        If Not IsNothing(daltaRa.Commands.CommandBase.ActiveTool) Then
            'Perform this action only for robotic tool ###
            Dim toolType = SysTools.GetSplit(0, daltaRa.Commands.CommandBase.ActiveTool.ToolClass.ToolType.ToString, "_", True)
            If (toolType <> "LH") And (Not toolType.StartsWith("X")) Then
                Exit Sub
            End If
        End If

        newSegment = False

        ' Sources may be names, the signed aliases "0", "-1", "-2", a numeric group index, or
        ' IN/OUT/REAG, which resolve to the currently active group indexes.
        Select Case SysTools.Unify(Source)
            Case "AIR", "0"
                SourceGroup = GraphicSource.AirIndex
                GradientColor = Drawing.Color.FromArgb(255, 30, 30, 30)
            Case "WASH", "WASTE", "AUX1", "-1"
                SourceGroup = GraphicSource.Aux1Index
                GradientColor = wr.Aux1Col
            Case "AUX2", "-2"
                SourceGroup = GraphicSource.Aux2Index
                GradientColor = wr.Aux2Col
            Case Else
                If IsNumeric(Source) Then
                    SourceGroup = CInt(Source)
                Else
                    If SysTools.Unify(Source) = "IN" Then
                        SourceGroup = ActiveInGroupIndex
                    Else
                        If SysTools.Unify(Source) = "OUT" Then
                            SourceGroup = ActiveOutGroupIndex
                        Else
                            If SysTools.Unify(Source) = "REAG" Then
                                SourceGroup = ActiveAuxGroupIndex
                            End If
                        End If
                    End If
                End If

                GradientColor = GroupColors.GetGroupColor(SourceGroup)
        End Select

        If SourceGroup = PrevSourceGroup AndAlso Segment <> -1 Then
            NewSource = False
        Else
            NewSource = True
        End If
        PrevSourceGroup = SourceGroup

        If SourceGroup = GraphicSource.AirIndex Then
            ' A run of air stays in one segment: a new segment starts only when the barrel is
            ' empty or the current top band's Source is not 0.
            If Segment = -1 OrElse VolumeSegment(Segment)(SourceCounter).Source <> 0 Then
                newSegment = True
            End If
        Else
            ' A new liquid source starts a segment after air or in an empty barrel; otherwise it
            ' is appended as another band of the current segment.
            If NewSource Then
                If Segment = -1 OrElse VolumeSegment(Segment)(SourceCounter).Source = 0 Then
                    newSegment = True
                Else
                    SourceCounter += 1
                    VolumeSegment(Segment).Add(New SegData)
                    VolumeSegment(Segment)(SourceCounter).Index = SourceCounter
                    VolumeSegment(Segment)(SourceCounter).Source = SourceGroup
                    VolumeSegment(Segment)(SourceCounter).Color = GradientColor
                End If
            Else
                If Not IsNothing(VolumeSegment) AndAlso Not IsNothing(VolumeSegment(Segment)) Then
                    If Segment >= 0 Then
                        If VolumeSegment(Segment).Count > 0 Then
                            VolumeSegment(Segment)(SourceCounter).Index = SourceCounter
                            VolumeSegment(Segment)(SourceCounter).Source = SourceGroup
                            VolumeSegment(Segment)(SourceCounter).Color = GradientColor
                        End If
                    End If
                End If
            End If
        End If
        NewSource = False

        If newSegment Then
            Segment += 1
            SourceCounter = 0
            ReDim Preserve VolumeSegment(Segment)
            VolumeSegment(Segment) = New List(Of SegData)
            VolumeSegment(Segment).Add(New SegData)
            VolumeSegment(Segment)(SourceCounter).Index = SourceCounter
            VolumeSegment(Segment)(SourceCounter).Source = SourceGroup
            VolumeSegment(Segment)(SourceCounter).Color = GradientColor

            ' The box is created only the first time a segment index is used. Later aspirations
            ' into that index reuse and resize it.
            On Error Resume Next
            If IsNothing(wr.VolBox(Segment)) Then
                wr.VolBox(Segment) = New but_SimpleButton
                On Error GoTo 0
                With wr.VolBox(Segment)
                    .Parent = wr.pnlToolBarrel
                    Set_SimpleButton_New(wr.VolBox(Segment))
                    .Corners.All = 0
                    .FillTypeLinear = Drawing.Drawing2D.LinearGradientMode.Horizontal
                    .HLStyle = but_SimpleButton.eHLStyle.None
                    .ForeColor = Drawing.Color.White
                    .Name = ""
                    .BorderWidth = 0
                    .Left = .BorderWidth
                    .Width = wr.pnlToolBarrel.Width - (.Left * 2)
                    .BorderShow = False
                    .FillType = but_SimpleButton.eFillType.GradientLinear
                    .Height = SysTools.rds(100)
                    .Top = wr.pnlToolBarrel.Height - wr.pnlToolBarrel.BorderWidth - wr.VolBox(Segment).Height
                End With
            End If
            On Error GoTo 0
        End If

        If Not IsNothing(VolumeSegment) AndAlso Not IsNothing(VolumeSegment(Segment)) Then
            If Segment >= 0 Then
                If VolumeSegment(Segment).Count > 0 Then
                    ' Volume is overwritten, not added, so callers pass the cumulative amount for
                    ' the current band. MoveBySteps passes StartPSteps minus the current steps.
                    VolumeSegment(Segment)(SourceCounter).Volume = AspVolSteps
                End If
            End If

        End If
        If Segment >= 0 Then
            With wr.VolBox(Segment)

                ' SetFillBlend also recomputes segmentVolume(Segment), which the height just below
                ' reads, so it must run first.
                .ColorFillBlend = SetFillBlend(Segment)
                If mmToPSteps = -1 Then
                    ' Height is 2 pixels per mm before SysTools.rds: for example 1000 steps at 100
                    ' steps per mm is 10 mm, giving rds(20).
                    .Height = SysTools.rds(Math.Abs(segmentVolume(Segment)) / Common.SamplerData.mm_to_PSteps * 2)
                Else
                    Dim VolHeight As Integer = SysTools.rds(Math.Abs(segmentVolume(Segment)) / mmToPSteps * 2)
                    .Height = VolHeight
                End If

            End With
        End If

        On Error Resume Next
        TotalVolume = 0
        ' The highest index sits on the barrel bottom, and each lower index is stacked on top of
        ' the one above it. The plunger rests on VolBox(0).
        For x As Integer = Segment To 0 Step -1
            TotalVolume += segmentVolume(x)
            If x = Segment Then
                wr.VolBox(x).Top = wr.pnlToolBarrel.Height - wr.pnlToolBarrel.BorderWidth - wr.VolBox(x).Height
            Else
                wr.VolBox(x).Top = wr.VolBox(x + 1).Top - wr.VolBox(x).Height
            End If
        Next
        If Not IsNothing(wr.VolBox(0)) Then
            wr.pnlPlunger.Top = wr.VolBox(0).Top - wr.pnlPlunger.Height
            wr.pnlPlunger.Update()
        Else
            wr.pnlPlunger.Top = 0
            wr.pnlPlunger.Update()
        End If

        If Segment >= 0 Then
            wr.VolBox(Segment).Show()
        End If
        wr.pnlToolBarrel.Refresh()
        wr.pnlToolBarrel.Visible = True
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Dispense argument is a running total since the Dispense command, and -1 means clear
    ''' everything. The total is turned into a step delta against prevDispSteps. Liquid is removed
    ''' from the highest segment index first, which is the box drawn at the bottom of the barrel.
    ''' </summary>
    Public Sub DispenseVolume(ByVal dispVolSteps As Single,
                              Optional ByVal mmToPSteps As Single = -1)

        Dim VolDisp As Single

        If IsNothing(VolumeSegment) Then Exit Sub

        ' Clear-all walks from the top index down, hiding and dropping each VolBox and zeroing its
        ' volume. It ends with VolumeSegment set to Nothing and Segment lowered once per segment.
        If dispVolSteps = -1 Then
            For i As Integer = VolumeSegment.Count - 1 To 0 Step -1
                wr.VolBox(i).Visible = False
                wr.VolBox(i) = Nothing
                segmentVolume(i) = 0
                segmentVolume(i) = 0

                Segment -= 1
                If i > 0 Then
                    ReDim Preserve VolumeSegment(i - 1)
                Else
                    VolumeSegment = Nothing
                End If
            Next
        Else
            ' Worked example with segments of 300 and 200 steps (index 1 holds 200): a delta of
            ' 200 removes segment 1, a delta of 250 removes it and takes 50 from segment 0, and a
            ' delta of 100 leaves segment 1 at 100.
            VolDisp = dispVolSteps - prevDispSteps
            prevDispSteps = dispVolSteps

            Try

                If IsNothing(VolumeSegment) OrElse IsNothing(VolumeSegment(0)) Then
                    Exit Sub
                End If

                Dim Xstart As Integer = VolumeSegment.GetUpperBound(0)

                For X As Integer = Xstart To 0 Step -1

                    If daltaRa.Common.Compare.IsSame(segmentVolume(X), VolDisp) Then
                        wr.VolBox(X).Visible = False
                        wr.VolBox(X) = Nothing
                        segmentVolume(X) = 0
                        segmentVolume(X) = 0
                        Segment -= 1
                        If X > 0 Then
                            ReDim Preserve VolumeSegment(X - 1)
                        Else
                            VolumeSegment = Nothing
                        End If

                        Exit For
                    ElseIf (segmentVolume(X) <= VolDisp) Or daltaRa.Common.Compare.IsSame(segmentVolume(X), VolDisp, 1, 1) Then
                        wr.VolBox(X).Visible = False
                        wr.VolBox(X) = Nothing

                        VolDisp = VolDisp - segmentVolume(X)
                        segmentVolume(X) = 0
                        segmentVolume(X) = 0
                        Segment -= 1
                        If X > 0 Then
                            X -= 1
                            ReDim Preserve VolumeSegment(X)
                            segmentVolume(X) = segmentVolume(X) - VolDisp

                            For i As Integer = 0 To VolumeSegment(X).Count - 1
                                ' Each band of the remaining segment loses a share of the
                                ' remainder in proportion to its PercentVol, as set by
                                ' SetFillBlend.
                                VolumeSegment(X)(i).Volume = VolumeSegment(X)(i).Volume - (VolDisp * VolumeSegment(X)(i).PercentVol)
                            Next

                            If mmToPSteps = -1 Then
                                wr.VolBox(X).Height = SysTools.rds(Math.Abs(segmentVolume(Segment)) / Common.SamplerData.mm_to_PSteps * 2)
                            Else
                                wr.VolBox(X).Height = SysTools.rds(Math.Abs(segmentVolume(Segment)) / mmToPSteps * 2)
                            End If

                        Else
                            VolumeSegment = Nothing
                        End If
                        Exit For
                    ElseIf segmentVolume(X) > VolDisp Then

                        segmentVolume(X) = segmentVolume(X) - VolDisp
                        For i As Integer = 0 To VolumeSegment(X).Count - 1
                            VolumeSegment(X)(i).Volume = VolumeSegment(X)(i).Volume - (VolDisp * VolumeSegment(X)(i).PercentVol)
                        Next

                        If mmToPSteps = -1 Then
                            wr.VolBox(X).Height = SysTools.rds(Math.Abs(segmentVolume(Segment)) / Common.SamplerData.mm_to_PSteps * 2)
                        Else
                            Dim VolHeight As Integer = SysTools.rds(Math.Abs(segmentVolume(Segment)) / mmToPSteps * 2)
                            wr.VolBox(X).Height = VolHeight
                        End If


                        Exit For
                    End If

                Next

                TotalVolume = 0
                ' Restacks the remaining boxes from the barrel bottom upward and re-totals
                ' TotalVolume. The plunger is then placed on top of VolBox(0), or at the top of
                ' the barrel when nothing is left.
                For x As Integer = Segment To 0 Step -1
                    TotalVolume += segmentVolume(x)
                    With wr.VolBox(Segment)
                        If x = Segment Then
                            wr.VolBox(x).Top = wr.pnlToolBarrel.Height - wr.pnlToolBarrel.BorderWidth - wr.VolBox(x).Height
                        Else
                            wr.VolBox(x).Top = wr.VolBox(x + 1).Top - wr.VolBox(x).Height
                        End If
                    End With
                Next

                ' With an empty barrel, the next aspiration's new-source test compares against
                ' group 0.
                If TotalVolume = 0 Then PrevSourceGroup = 0

                If Not IsNothing(wr.VolBox(0)) Then
                    wr.pnlPlunger.Top = wr.VolBox(0).Top - wr.pnlPlunger.Height
                Else
                    wr.pnlPlunger.Top = 0
                End If

                wr.pnlToolBarrel.Refresh()
                wr.pnlToolBarrel.Visible = True
            Catch ex As Exception
                DebugHelper.WriteDebugInfo("Dispense volume - " & ex.Message)
                DebugHelper.WriteDebugError(ex.Message)

                wr.pnlToolBarrel.Visible = True

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds a hard-edged gradient for one segment: each band's colour appears twice, and
    ''' positions are cumulative volume fractions, each repeated. Example with bands of 30 and 70:
    ''' colours c0,c0,c1,c1 at 0,0.3,0.3,1. With bands of 20,30,50 the points are
    ''' 0,0.2,0.2,0.5,0.5,1.
    ''' </summary>
    Private Function SetFillBlend(ByVal Segment As Integer) As DaltaraControlClass
        Dim x As Integer = -1
        Dim TopSegment As Integer = VolumeSegment(Segment).Count - 1
        Dim TopSegmentGrp As Integer = VolumeSegment.Count - 1
        Dim iArray(0 To 0) As Color : Dim xArray(0 To 0) As Single
        Dim EpControlClass As DaltaraControlClass = New DaltaraControlClass

        Dim sourceCount As Integer = -1

        ' Keeps segmentVolume the same length as VolumeSegment without losing the sums of the
        ' other segments. This segment's sum is rebuilt from its bands.
        ReDim Preserve segmentVolume(TopSegmentGrp)
        segmentVolume(Segment) = 0.0
        ' A single band fills the whole segment: PercentVol is 1 and both gradient ends use its
        ' colour.
        If TopSegment = 0 Then
            segmentVolume(Segment) = VolumeSegment(Segment)(0).Volume : VolumeSegment(Segment)(0).PercentVol = 1
            iArray(0) = VolumeSegment(Segment)(0).Color
            EpControlClass.iColor = New Color() {iArray(0), iArray(0)}
            EpControlClass.iPoint = New Single() {0, 1}

            Return EpControlClass
        End If

        Dim iArrayCount As Integer = -1
        For t As Integer = 0 To TopSegment
            iArrayCount += 1
            ReDim Preserve iArray(iArrayCount + 1)
            iArray(iArrayCount) = VolumeSegment(Segment)(t).Color
            segmentVolume(Segment) += VolumeSegment(Segment)(t).Volume
            iArrayCount += 1
            iArray(iArrayCount) = iArray(iArrayCount - 1)
        Next

        xArray(0) = 0
        Dim xArrayCount As Integer = 0
        ' Only the first TopSegment bands get a boundary and a PercentVol here. The final stop is
        ' fixed at 1 after the loop.
        For t As Integer = 0 To TopSegment - 1
            xArrayCount += 1
            ReDim Preserve xArray(xArrayCount + 1)
            If xArrayCount > 1 Then
                xArray(xArrayCount) = VolumeSegment(Segment)(t).Volume / segmentVolume(Segment)
                VolumeSegment(Segment)(t).PercentVol = xArray(xArrayCount)
                xArray(xArrayCount) = xArray(xArrayCount - 1) + xArray(xArrayCount)
            Else
                xArray(xArrayCount) = VolumeSegment(Segment)(t).Volume / segmentVolume(Segment)
                VolumeSegment(Segment)(t).PercentVol = xArray(xArrayCount)
            End If

            xArrayCount += 1
            xArray(xArrayCount) = xArray(xArrayCount - 1)
        Next

        xArrayCount += 1
        ReDim Preserve xArray(xArrayCount) : xArray(xArrayCount) = 1

        EpControlClass.iColor = iArray
        EpControlClass.iPoint = xArray

        Return EpControlClass
    End Function

End Module
