Imports daltaRa.Common
Imports daltaRa.Commands
Imports daltaRa.Common.Interfaces_C
Imports Interfaces_VB
Imports daltaRa.Data
Imports daltaRa.Sampler
Imports daltaRa.Tasks.DeckCalibration
Imports daltaRa.PresentationLayer.Debug

''' <summary>
''' Calibration screen for the deck. LoadForm builds every control while the form is hidden. The
''' Load event then fades the form in and runs ShowMessages, which connects, reads the stored
''' calibration and walks the user through fitting the plates and the post. Only after that do the
''' Calibrate and Test buttons become usable.
''' </summary>
Public Class Deck_Calibrate
    Implements iFormDisplay_New, iShowConnect

    Public MenuArray(8) As String
    Public but_Menu(8) As but_SimpleButton
    Private pnl_Menu As pnl_SimplePanel
    Public pnlWait As pnl_SimplePanel
    Public DeckSpace As pnl_SimplePanel
    Public Deck As pnl_SimplePanel
    Public MatMarker As TableLayoutPanel
    Public pnl_TopviewToolRack As pnl_SimplePanel
    Public PosLabel(16) As pnl_SimplePanel
    Public DeckHolder As pnl_SimplePanel
    Public WashPort As but_TubeButton
    Public WastePort As but_TubeButton
    Public WasteStation As pnl_SimplePanel
    Public pnlWashStation As pnl_SimplePanel
    Public borderwidth As Integer
    Public pnlToolRack As pnl_SimplePanel
    Public TopViewTools(Declarations.gToolStationsSize) As but_TubeButton
    Public TopViewRack(1) As pnl_SimplePanel
    Public ShowViewCalPost As pnl_SimplePanel
    Public m_workflowController As Presentation.Views.WorkflowRunViewController
    Private but_Calibrate As but_SimpleButton
    Private but_Test As but_SimpleButton
    Private DeckScaleFactor As Double
    Public pnlData As pnl_SimplePanel
    Public SysStatus As pnl_SimplePanel
    Public Motors As pnl_SimplePanel
    Public pnlTime As pnl_SimplePanel
    Public XPos As pnl_SimplePanel
    Public ppos As pnl_SimplePanel
    Public fpos As pnl_SimplePanel
    Public gpos As pnl_SimplePanel
    Public reply As pnl_SimplePanel
    Public rpos As pnl_SimplePanel
    Public ypos As pnl_SimplePanel
    Public zpos As pnl_SimplePanel
    Public MyOp As pnl_SimplePanel
    Public MyStatus As pnl_SimplePanel
    Public pnlCycles As pnl_SimplePanel
    Private pnlOption_Holder As pnl_SimplePanel
    Private pnlbut_Axis_1 As pnl_SimplePanel
    Private pnlbut_Axis_2 As pnl_SimplePanel
    Private pnlbut_Axis_3 As pnl_SimplePanel
    ''' <summary>
    ''' The order matches the butAxis slots 0 to 5. It also matches the character order of the axis
    ''' mask that Calibrate builds for SetCalibAxis, so reordering these members changes which axes
    ''' get calibrated.
    ''' </summary>
    Private Enum CalibAxis
        XY
        Z
        TY
        TZ
        B
        R
    End Enum
    Private but_Axis(6) As String
    Private butAxis(5) As but_SimpleButton
    Public pnlCalibData As pnl_SimplePanel
    Public pnlDeckHeader As but_Button
    Private pnlSerialNoHeader As pnl_SimplePanel
    Private SerialNo As TextBox
    Public CalDatHeader() As pnl_SimplePanel
    Public CalDat() As TextBox
    ''' <summary>
    ''' The values 0 to 15 index both CalDat and CalDatHeader, and each header label is the member
    ''' name with underscores turned into spaces. The layout loop puts even members in the left
    ''' column and odd members in the right. Calib_Date must stay last (15), because it is laid out
    ''' on its own above the grid. Unlock_Data depends on Bumper_Offset..Calib_Date being 12..15.
    ''' </summary>
    Private Enum enumCalib_Data
        X_Offset
        X_Grad
        Y_Offset
        Y_Grad
        Z_Offset
        Z_GradRear
        Z_GradFront
        Z_BackToFrontDiff
        X_Coeff
        Y_Coeff
        ToolRackOffset_Y
        ToolRackOffset_Z
        Bumper_Offset
        Rotate_Offset
        ToolRackOffset_X
        Calib_Date
    End Enum
    Private pnlMotorStatus As pnl_SimplePanel
    Public MyMotors As pnl_SimplePanel
    Private X_Pos As Double
    Private Y_Pos As Double
    Private Z_Pos As Double
    Private P_Pos As Double
    Private F_Pos As Double
    Private pF_Pos As Double
    Public Target As RC_Target
    Public HLineL As RC_Line
    Public VlineT As RC_Line
    Public HLineR As RC_Line
    Public VlineB As RC_Line
    Private But_calibX As CheckBox
    Private But_calibY As CheckBox
    Private But_calibZ As CheckBox
    Public pnlStatus As pnl_SimplePanel
    Public pnlStatusDetails As pnl_SimplePanel
    Private pnlSystemStatus As pnl_SimplePanel
    Public pnlStatusTimer As but_TubeButton
    Private BottomPoint As Integer = 0

    Public CalibRack() As pnl_SimplePanel
    Private DialogHolder As pnl_SimplePanel
    Private DialogScroller As pnl_SimplePanel
    Private UpArrow As but_ArrowButton
    Private dwnArrow As but_ArrowButton
    Private BackArrow As but_ArrowButton
    Private FwdArrow As but_ArrowButton
    Public CalibDataText As RTFForm
    Private mRtfPrint As RTFForm
    Private ArrowHolder As pnl_SimplePanel
    Private but_func(1) As String
    Private ButFunc(1) As but_SimpleButton
    Private startTime As DateTime
    Private endTime As DateTime
    Public DataDisp As TextBox
    Public pnlIdle As but_TubeButton
    Public pnlBumper As but_TubeButton
    Public pnlTubeDetect As but_TubeButton
    Private but_ManualSave As but_SimpleButton
    Private CalibAllowed As Boolean = True
    Private TestAllowed As Boolean = True
    Private Const SHOW_CALIBRATION_DATA As Boolean = False
    Private SysSerialNo As String = String.Empty
    Private unlock(3) As Boolean
    Private CalibMode As Calib_Mode
    Private _commandLogsService As New CommandLogs.CommandLogsService()

    Private FullCalib As Boolean = False

    Private pnlHeader_new As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
    Public but_SimMode As New but_SimpleButton


    Private m_canCalibrate As Boolean = True

#Region "individual Point Calibration"
    Private DataDispHolder As but_Button
    ''' <summary>
    ''' Field initializers run in declaration order, so this value must stay declared above
    ''' Calibpoint. The array bound below is taken from it. Calibpoint then has slots 0 to 10, and
    ''' slot 0 is never filled, because every loop runs from 1 to totalCalibPoints.
    ''' </summary>
    Public totalCalibPoints = 10

    ''' <summary>
    ''' Each index must equal the numeric value of the CalibPos set as that button's Tag.
    ''' UpdateCalibDisplay compares the loop index directly with the parsed CalibPos.
    ''' </summary>
    Public Calibpoint(totalCalibPoints) As but_SimpleButton
    ''' <summary>
    ''' Only slots 1 to 4 and 10 are used, matching CalibPos Pos1 to Pos4 and Pos10. These slots are
    ''' Nothing whenever test mode is not active.
    ''' </summary>
    Public testpoint(10) As but_SimpleButton

    Private moveZpos As Single = 150
    Private goffset As Single = CommandBase.MaxPiercerProtrusion()
    Private footpos As Single = 70
    Private skimpos As Single = 2
    Private zposMsg As String = String.Empty
    Private postHeight As Single = 140
    Private Zbump As Single = 0
    Private FBump As Single = 0

#End Region

    Private Sub Deck_Calibrate_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
    End Sub

    Private Sub Deck_Calibrate_Deactivate(sender As Object, e As System.EventArgs)
        Exit Sub
    End Sub
    Private Sub Deck_Calibrate_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs)
        Exit Sub
    End Sub

    Private Sub OnGraphicCommand(sender As Object, args As wfGraphicEventArgs)

        Graphics_Interpreter.Active_Form = Me

        If SystemSettings.showOnGraphics Then
            Console.WriteLine("OnGraphics = " + Graphics_Interpreter.Active_Form.Name)
        End If
        Try
            ' Graphic commands can arrive off the UI thread, so they are marshalled with Invoke
            ' before the interpreter draws. Active_Form is set first so the interpreter draws on
            ' this form. Failures are only logged.
            If Me.InvokeRequired Then
                Dim d As New Declarations.wfGraphicEventDelegate(AddressOf Graphics_Interpreter.Graphic_Handler)
                Me.Invoke(d, New Object() {args})
            Else
                Graphics_Interpreter.Graphic_Handler(args)
            End If
        Catch ex As Exception
            DebugHelper.WriteDebug(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Also called from StartTest with Nothing arguments. Close raises FormClosing, which detaches
    ''' the graphic handler.
    ''' </summary>
    Public Sub Back_Click(sender As but_IndentedRound, e As System.EventArgs) Implements iFormDisplay_New.Back_Click
        PresentationLayer.Models.AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.exitCalibrateDeck.ToString())
        Me.Hide()
        Me.Close()
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' The Finally restores the header, the test points and the buttons even if locking fails.
    ''' </summary>
    Private Sub ExitTesting()
        Try
            If Not daltaRa.Sampler.daltaRaSampler.Instance.Sys_Locked_Read() Then
                SysTools.WaitDisplay(Me, True, "Locking System. Please wait....")
                LockCommands.Instance.LockSystem()
                SysTools.WaitDisplay(Me, False)
            End If
        Finally
            SysTools.WaitDisplay(Me, False)
            Header_New.HeaderButtons_Enabled(True, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
            DrawTestPoints(False)
            CalibMode = Calib_Mode.Start
            UpdateButtons()
        End Try
    End Sub

    ''' <summary>
    ''' When errorMsg is given, the failure dialog is shown but the system is not locked here. The
    ''' dialog only tells the user it will lock, and only when it is not already locked.
    ''' </summary>
    Public Sub ExitCalib(Optional errorMsg As String = "")
        Try
            Dim isSystemLocked As Boolean = daltaRa.Sampler.daltaRaSampler.Instance.Sys_Locked_Read()
            If Not errorMsg = "" Then
                Dim title As String = ""
                If Not isSystemLocked Then
                    title = "The system will proceed to lock itself."
                End If

                Dim instruction As String = "Please ensure the calibration probe has been removed, the piercer is not bent and the bumper is fitting correctly."

                FrmDialog.DisplayMessage("Calibration procedure failed. " & Environment.NewLine & errorMsg & Environment.NewLine &
                                         Environment.NewLine & instruction & Environment.NewLine & title & Environment.NewLine)
                FrmDialog.ShowDialog(Me)
            Else
                If Not isSystemLocked Then
                    SysTools.WaitDisplay(Me, True, "Locking System. Please wait....")
                    LockCommands.Instance.LockSystem()
                    SysTools.WaitDisplay(Me, False)
                End If
            End If
        Finally
            SysTools.WaitDisplay(Me, False)
            Header_New.HeaderButtons_Enabled(True, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
            AxisButtons_Locked(False)
            CalibMode = Calib_Mode.Start
            UpdateButtons()
        End Try
    End Sub

    Public Sub ShowMessages()

        DeckHolder.Visible = True
        SysTools.WaitDisplay(Main, False) ' Added as a check as prep flow can leave it locked
        If Not Mode.IsDemo Then
            SysTools.WaitDisplay(Me, True, "Loading Calibration Data from the" & vbCrLf & "daltaRa Sample Preparation Workstation" & vbCrLf & "Connecting to daltaRa...")
            ' Outside demo mode, the calibration is not applied while the data is loaded and
            ' shown. TestThePoint switches it on only for its own moves.
            daltaRa.Sampler.Calibration.Instance.ApplyCalibration = False
        End If
        Dim rtn As CalibLoad = RunCommands.ConnectToDaltara(False, False, False, True, True, True)

        If rtn = CalibLoad.Failed Then
            SysTools.WaitDisplay(Me, False)
            FrmDialog.DisplayMessage("Could not connect to the daltaRa" & vbCrLf &
            "Please ensure it is switched on" & vbCrLf &
             "and either the USB cable is connected or BlueTooth is active")
            FrmDialog.ShowDialog(Me)
            Exit Sub
        Else
            SysSerialNo = daltaRaSampler.Instance.GetInstrumentSerialNumber()
            If SysSerialNo = String.Empty Then
                SysTools.WaitDisplay(Me, False)
                FrmDialog.DisplayMessage("Could not read the daltaRa Serial Number")
                FrmDialog.ShowDialog(Me)
                Exit Sub
            Else
                SerialNo.Text = SysSerialNo
                SysTools.WaitDisplay(Me, True, "Loading Calibration Data from the" & vbCrLf & "daltaRa Sample Preparation Workstation" & vbCrLf & "Retrieving calibration data...")
                Dim b As Boolean = True
                ' Retries the read until it succeeds or the user cancels. Only SamplerException is
                ' caught here; any other exception ends this method.
                Do While (True)
                    b = True
                    Try
                        daltaRa.Sampler.Calibration.Instance.LoadCalibData(True)
                    Catch ex As SamplerException
                        b = False
                    End Try
                    SysTools.WaitDisplay(Me, False)
                    If b = False Then
                        FrmDialog.DisplayMessage("Could not read calibration data from the daltaRa" & vbCrLf & "Press OK to try again", "Ok|Cancel")
                        FrmDialog.ShowDialog(Me)
                    Else
                        Exit Do
                    End If
                    ' This line is reached only after the failure dialog, because a successful
                    ' read leaves the loop first.
                    If Msg.dialogReply = System.Windows.Forms.DialogResult.Cancel Then
                        Exit Sub
                    End If
                Loop

                but_ManualSave.Enabled = True
                Display_CalibData()
                but_Test.Visible = True
                If FullCalib Then
                    but_Test.Visible = False
                End If
                ' False means the user cancelled, or the form is to close once its Load is
                ' over. No control may be touched after that.
                If Not ShowNormalMsg() Then
                    Exit Sub
                End If
                but_Calibrate.Enabled = CalibAllowed

                If daltaRa.Sampler.daltaRaSampler.Instance.IsConnected Then
                    If daltaRa.Sampler.daltaRaSampler.Instance.IsInitialized Then
                        but_Test.Enabled = True
                    End If
                    pnlOption_Holder.Enabled = True
                End If

                UpdateButtons()
            End If
        End If

    End Sub
    Private Function ShowNormalMsg() As Boolean
        Dim msgText As String = "Visit www.instrument-vendor.example for installation instructions"
        Dim pnl As pnl_SimplePanel = DeckSpace
        If FullCalib Then
            If Not ShowFullCalibMsg() Then
                Return False
            End If
        End If
        Dim CalibrationType As String = "Adapter Plates"

        DeckHolder.Visible = False
        msgText = "If 'NO' is selected, then the old calibration procedure will be performed using the Adapter Plates. Select 'YES' to use the Calibration Post."
        FrmDialog.DisplayFixedMsg(Me, pnl.Left, pnl.Top + pnl.Height + SysTools.sn(9), pnl.Width, SysTools.sn(150), "Do you have the Calibration Post (shown in the picture below) to perform the calibration procedure?", "Yes|No", ContentAlignment.TopCenter, False, msgText)
        Try
            ShowViewCalPost = New pnl_SimplePanel
            With ShowViewCalPost
                .Parent = FrmDialog.Dialog
                Set_SimplePanel_New(ShowViewCalPost)
                .Left = SysTools.sn(80)
                .Top = SysTools.sn(64)
                .Height = SysTools.sn(80)

                .Width = sd(55) * 8
                .BackgroundImageLayout = ImageLayout.Zoom
                Dim fullfn As String = daltaRaSpecialFolders.RackImagesFolder & String.Format("\0000 Images\Calibration_Post.png")
                .BackgroundImage = Bitmap.FromFile(fullfn)
                .BringToFront()
            End With
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
        FrmDialog.ShowDialog(Me)

        ' The answer drives the mat graphic, the test and post coordinates and the post check
        ' before each run.
        If Msg.dialogReply = Windows.Forms.DialogResult.No Then
            CalibDataWriter.usingCalibrationPost = False
        Else
            CalibDataWriter.usingCalibrationPost = True
            CalibrationType = "Adapter Plate and Calibration Post"
        End If
        ' The mat at position 1 is redrawn so it shows the post-sized graphic when the post is
        ' used.
        TopViewRack(0).Dispose()
        Install_CalibMats()
        TopViewRack(0).Refresh()
        DeckHolder.Visible = True
        Deck.Text = "Install the calibration " & vbCrLf & CalibrationType & vbCrLf & "at position 1 and 15"
        msgText = "Calibration " & CalibrationType & " must be installed to perform a Calibration or to Test the Calibration Points"
        FrmDialog.DisplayFixedMsg(Me, pnl.Left, pnl.Top + pnl.Height + SysTools.sn(9), pnl.Width, SysTools.sn(150), "Are the calibration " + CalibrationType.ToUpper + " installed and positioned correctly as shown above?", "Yes|No", ContentAlignment.TopCenter, False, msgText)
        FrmDialog.ShowDialog(Me)
        Deck.Text = ""
        msgText = ""
        If Msg.dialogReply = Windows.Forms.DialogResult.No Then
            CalibDataWriter.MatsInstalled = False
        Else
            CalibDataWriter.MatsInstalled = True
        End If
        Dim Message As String = String.Empty
        If CalibDataWriter.MatsInstalled = False Then
            If FullCalib Then
                Message = "The Calibration " + CalibrationType + " must be correctly installed to perform a Calibration"
            Else
                Message = "The Calibration " + CalibrationType + " must be correctly installed to perform a Calibration or to Test the Calibration Points"
            End If
            msgText = "Select Ok to go back"
            FrmDialog.DisplayFixedMsg(Me, pnl.Left, pnl.Top + pnl.Height + SysTools.sn(9), pnl.Width, SysTools.sn(150), Message, "OK", ContentAlignment.TopCenter, False, msgText)
            FrmDialog.ShowDialog(Me)
            ' This runs inside the form's Load: the form closes and is disposed once the Load is
            ' over, as Back closes it. Callers must stop at once on False.
            Me.BeginInvoke(New MethodInvoker(Sub()
                                                 Me.Hide()
                                                 Me.Close()
                                                 Me.Dispose()
                                             End Sub))
            Return False
        End If
        If Message > String.Empty Then
            FrmDialog.DisplayFixedMsg(Me, pnl.Left, pnl.Top + pnl.Height + SysTools.sn(9), pnl.Width, SysTools.sn(150), Message, "OK", ContentAlignment.TopCenter, False, msgText)
            FrmDialog.ShowDialog(Me)
        End If
        ' All six axis buttons become selectable only after the plates are confirmed fitted.
        If CalibAllowed Then
            butAxis(0).Enabled = True
            butAxis(1).Enabled = True
            butAxis(2).Enabled = True
            butAxis(3).Enabled = True
            butAxis(4).Enabled = True
            butAxis(5).Enabled = True
            butAxis(5).Text = "Foot Rotation *"
            pnlOption_Holder.AuxText = "   * requires removal of calibration" & vbCrLf & "     probe during procedure"
            pnlOption_Holder.Height = pnlbut_Axis_3.Top + pnlbut_Axis_3.Height + SysTools.sn(35)
            Button_Flash.FlashText(pnlOption_Holder, 300, Color.Black, Skin.DarkGray, True)
        End If

        CalibMode = Calib_Mode.Start
        UpdateButtons()
        pnl = Nothing
        Return True
    End Function
    Private Function ShowFullCalibMsg() As Boolean
        Dim msgText As String
        Dim btnReturn As String = "Select OK to perform a System Calibration or Cancel to return"
        Dim pnl As pnl_SimplePanel = DeckSpace
        DeckHolder.Visible = False
        ' Coming from the instructions viewer shows the welcome text once, with OK only. The flag
        ' is cleared first, and the Cancel prompt below is skipped.
        If AppGlobals.fromInstructionsViewer Then
            AppGlobals.fromInstructionsViewer = False
            If Calibration.Instance.FullCalibration = Calibration.FullCalib.Yes Then
                Dim FoundCalib As Object = "Welcome to the Calibration Screen" & vbCrLf &
                "This daltaRa Workstation has not been previously calibrated" & vbCrLf &
                "It must be calibrated before any workflows can be run" & vbCrLf &
                "After clicking OK to dismiss this message, read all following messages" & vbCrLf &
                "Once you are ready to Calibrate:" & vbCrLf &
                "1: Click the 'Calibrate Deck' button to begin Calibration" & vbCrLf &
                "2: Once Calibration has completed, click the 'Back' button to return to the Instructions Viewer"
                FrmDialog.DisplayFixedMsg(Me, pnl.Left, pnl.Top + pnl.Height + SysTools.sn(9), pnl.Width, SysTools.sn(250), FoundCalib, "OK", ContentAlignment.TopCenter, False, "")
                FrmDialog.ShowDialog(Me)
                DeckSpace.Text = ""
                Return True
            End If
        End If
        ' An uncalibrated instrument offers Cancel, which returns False and stops the flow in
        ' ShowNormalMsg.
        If Calibration.Instance.FullCalibration = Calibration.FullCalib.Yes Then
            msgText = "This daltaRa Workstation has not been previously calibrated?" & vbCrLf &
            "It must be calibrated before any workflows can be run"
            FrmDialog.DisplayFixedMsg(Me, pnl.Left, pnl.Top + pnl.Height + SysTools.sn(9), pnl.Width, SysTools.sn(150), msgText, "Cancel|OK", ContentAlignment.TopCenter, False, btnReturn)
            FrmDialog.ShowDialog(Me)
            If Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then
                Return False
            End If
        End If
        DeckSpace.Text = ""
        Return True
    End Function

    Public Sub Display_CalibData()
        CalDat(enumCalib_Data.X_Offset).Text = Calibration.Instance.XOffset.ToString()
        CalDat(enumCalib_Data.X_Grad).Text = Calibration.Instance.XGrad.ToString()
        CalDat(enumCalib_Data.Y_Offset).Text = Calibration.Instance.YOffset.ToString()
        CalDat(enumCalib_Data.Y_Grad).Text = Calibration.Instance.YGrad.ToString()
        CalDat(enumCalib_Data.Z_Offset).Text = Calibration.Instance.ZOffset.ToString()
        CalDat(enumCalib_Data.Z_GradRear).Text = Calibration.Instance.ZGradRear.ToString()
        CalDat(enumCalib_Data.Z_GradFront).Text = Calibration.Instance.ZGradFront.ToString()
        CalDat(enumCalib_Data.Z_BackToFrontDiff).Text = Calibration.Instance.ZBackToFrontDiff.ToString()
        CalDat(enumCalib_Data.ToolRackOffset_Y).Text = Calibration.Instance.ToolRackOffset_Y.ToString()
        CalDat(enumCalib_Data.ToolRackOffset_Z).Text = Calibration.Instance.ToolRackOffset_Z.ToString()
        CalDat(enumCalib_Data.X_Coeff).Text = Calibration.Instance.X_Coeff.ToString()
        CalDat(enumCalib_Data.Y_Coeff).Text = Calibration.Instance.Y_Coeff.ToString()
        CalDat(enumCalib_Data.Bumper_Offset).Text = Calibration.Instance.Bumper_Offset.ToString()
        CalDat(enumCalib_Data.Rotate_Offset).Text = Calibration.Instance.Rotate_Offset.ToString()
        CalDat(enumCalib_Data.ToolRackOffset_X).Text = Calibration.Instance.ToolRackOffset_X.ToString()
        CalDat(enumCalib_Data.Calib_Date).Text = FormatCalibDate(Calibration.Instance.Calib_Date.ToString())
        SerialNo.Text = SysSerialNo

    End Sub
    ''' <summary>
    ''' Expects the stored date as exactly six digits, YYMMDD, because Mid slices by fixed position.
    ''' Non-numeric text makes Convert.ToInt64 throw. The two-digit year is built as year 1 to 99 of
    ''' a DateTime, and the literal "20" in the format puts the century back in front of "yy".
    ''' </summary>
    Private Function FormatCalibDate(caldate As String) As String
        Dim testyear As Long = Convert.ToInt64(caldate)

        ' Zero or a negative value means the instrument has no calibration. As a side effect this
        ' switches the form into full-calibration mode.
        If testyear <= 0 Then
            FullCalib = True
            Return "NA"
        End If


        Dim yr As Integer = Mid(caldate, 1, 2)
        Dim mth As Integer = Mid(caldate, 3, 2)
        Dim day As Integer = Mid(caldate, 5, 2)
        Dim d As DateTime = New DateTime(yr, mth, day)

        Return String.Format("{0:MMM dd, 20yy}", d)
    End Function


    Public Function LoadForm(parent As Form, Optional FullCalibration As Boolean = False) As Boolean
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        AppGlobals.BumperVars.g_RunState = EnumRunState.Homed
        ' The form is built while invisible and fully transparent. The Load handler shows it
        ' afterwards and fades it in.
        Me.Visible = False
        Me.Opacity = 0
        Me.SendToBack()
        Header_New.SetSize_New(Me)
        Me.Visible = False
        FullCalib = FullCalibration
        DrawHeader_New("Calibrate Deck")
        RunCommands.Initialise(Me)
        ' Paired with the RemoveHandler in FormClosing. Without that removal the router would keep
        ' calling this disposed form.
        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        ' DrawDeck must come first because it sets DeckScaleFactor, DeckSpace and Deck, which
        ' everything after it measures from. DrawFuncButtons needs pnlCalibData and CalDat(14)
        ' from DrawCalibDataPanel. LockData below needs both CalDat and but_ManualSave to exist.
        DrawDeck()

        DrawCalibDataPanel()
        DrawFuncButtons()
        Install_CalibMats()
        DrawCalibPoints()
        Me.Refresh()

        LockData(True)
        Dim ConnectRtn As CalibLoad = RunCommands.ConnectToDaltara(True, True, False, True, True, False)
        If ConnectRtn = CalibLoad.Failed Then
            Return False
        Else
            ' A full calibration requested by the instrument overrides the caller's argument.
            ' Nothing in this method turns full mode back off.
            If Calibration.Instance.FullCalibration = Calibration.FullCalib.Yes Then
                FullCalib = True
            End If
            If FullCalib Then
                Header_New.HeaderText(pnlHeader_new, "Calibrate Deck//FULL CALIBRATION")
            End If
            UpdateButtons()
            Return True
        End If

    End Function

    Private Sub DrawHeader_New(header_text As String)
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, but_SimMode)
        Header_New.HeaderText(pnlHeader_new, header_text)

    End Sub
    ''' <summary>
    ''' Converts deck units (the whole holder is 1100 × 440) to pixels. The result rounds half to
    ''' even when it becomes an Integer, so per-column sizes can drift from larger sizes. For
    ''' example, with a factor of 0.5, sd(55) = 27.5 rounds to 28, so 16 columns come to 448 pixels
    ''' while sd(880) is 440.
    ''' </summary>
    Public Function sd(no As Single) As Integer
        Return no * DeckScaleFactor
    End Function
    Public Sub DrawCalibDataPanel()
        Dim childVis As Boolean = False
        Dim x As Integer = SysTools.sn(3)

        pnlCalibData = New pnl_SimplePanel
        With pnlCalibData
            .Parent = Me
            Set_SimplePanel_New(pnlCalibData)
            .Left = DeckSpace.Left + DeckSpace.Width + SysTools.sn(15)
            .Width = Skin.Background.FramePos_right - .Left - SysTools.sn(10)
            .Font = eFont.Font("Arial", SysTools.sn(6), FontStyle.Bold)

            .Top = DeckSpace.Top
            ' With childVis False the value grid stays hidden, and the header shows the last
            ' calibration date instead.
            .Visible = childVis
            .BackColor = Color.Transparent
            .BringToFront()
        End With
        pnlDeckHeader = New but_Button
        With pnlDeckHeader
            .Parent = Me
            Button_Settings.Set_SimplePanel(pnlDeckHeader)
            .Left = DeckSpace.Left + DeckSpace.Width + SysTools.sn(15)
            .Height = SysTools.sn(26)
            .Width = SystemSettings.frmPageWidth - .Left - SysTools.sn(10)
            .BorderWidth = 0
            .BorderShow = False
            .Top = pnlCalibData.Top - .Height
            .Visible = True
            .BackColor = Color.Transparent
            If childVis Then
                .Font = eFont.Font("Arial", SysTools.sn(9), FontStyle.Bold)
                .ForeColor = Skin.DarkOrange
                .Text = " Calibration Data"
            Else
                .Font = eFont.Font("Arial", SysTools.sn(9), FontStyle.Regular)
                .ForeColor = Skin.Black
                If Calibration.Instance.Calib_Date = 0 Then
                    .Text = "System not calibrated"
                Else
                    Dim month As Short = 0
                    Try
                        ' Characters 2–3 of the date hold the month (1–12). Subtracting 1 gives
                        ' the 0-based index into daltaRaDateTime.months.
                        month = (New eVal(Calibration.Instance.Calib_Date.ToString.Substring(2, 2))).ToInt16() - 1
                    Catch ex As Exception
                        DebugHelper.WriteException("DrawCalibDataPanel() Exception:\n" & ex.Message)
                        month = (New eVal(Calibration.Instance.Calib_Date.ToString.Substring(2, 2))).ToInt16() - 1
                    End Try

                    Dim year As String = "20" & Calibration.Instance.Calib_Date.ToString.Substring(0, 2)
                    Dim month2 As String = daltaRaDateTime.months(month)
                    Dim day As String = Calibration.Instance.Calib_Date.ToString.Substring(4, 2)


                    .Text = "Last Calibrated: " & day & " " & month2 & " " & year
                End If
            End If
            .BringToFront()
        End With

        pnlSerialNoHeader = New pnl_SimplePanel
        With pnlSerialNoHeader
            .Parent = pnlCalibData
            Set_SimplePanel_New(pnlSerialNoHeader)
            .Font = eFont.Font("Arial", SysTools.sn(6), FontStyle.Regular)
            .Text = "daltaRa Serial No"
            .TextAlign = ContentAlignment.BottomLeft
            .Padding = New Windows.Forms.Padding(0, 2, 0, 0)
            .Margin = New Padding(0)
            .ForeColor = Color.Black
            .Tag = Me.Text
            .Height = 18
            .Visible = True
            .Left = SysTools.sn(1)
            .Width = pnlCalibData.Width - .Left * 2
            .Top = SysTools.sn(1)

        End With

        SerialNo = New TextBox
        With SerialNo
            .Parent = pnlCalibData
            .Text = ""
            .Font = eFont.Font("Calibri", SysTools.sn(9), FontStyle.Bold)
            .Tag = Me.Text
            ' This numeric Name is not cosmetic. Unlock_Data subtracts Bumper_Offset (12) from it,
            ' so 14 selects unlock slot 2. It shares the value 14 with CalDat(ToolRackOffset_X),
            ' which has no unlock handler.
            .Name = 14
            .Padding = New Windows.Forms.Padding(0)
            .Margin = New Padding(0)
            .Height = 21
            .Left = SysTools.sn(1)
            .ReadOnly = True
            .Visible = True
            .Width = pnlCalibData.Width - .Left * 2 - SysTools.sn(2)
            .Top = pnlSerialNoHeader.Top + pnlSerialNoHeader.Height + SysTools.sn(1)
        End With

        ' ReDim (15) gives 16 slots, one per enumCalib_Data member.
        ReDim Preserve CalDatHeader(15)
        ReDim Preserve CalDat(15)
        CalDatHeader(enumCalib_Data.Calib_Date) = New pnl_SimplePanel
        With CalDatHeader(enumCalib_Data.Calib_Date)
            .Parent = pnlCalibData
            Set_SimplePanel_New(CalDatHeader(enumCalib_Data.Calib_Date))
            .Font = eFont.Font("Arial", SysTools.sn(6), FontStyle.Regular)
            .Text = Trim(Replace(System.Enum.GetName(GetType(enumCalib_Data), enumCalib_Data.Calib_Date), "_", " "))
            .TextAlign = ContentAlignment.BottomLeft
            .Padding = New Windows.Forms.Padding(0, 2, 0, 0)
            .Margin = New Padding(0)
            .ForeColor = Color.Black
            .Tag = Me.Text
            .Height = 18
            .Visible = True
            .Left = SysTools.sn(1)
            .Width = pnlSerialNoHeader.Width
            .Top = SerialNo.Top + SerialNo.Height + x
        End With

        CalDat(enumCalib_Data.Calib_Date) = New TextBox
        With CalDat(enumCalib_Data.Calib_Date)
            .Parent = pnlCalibData
            .Font = eFont.Font("Calibri", SysTools.sn(9), FontStyle.Bold)
            .Text = ""
            .Tag = Me.Text
            .Name = "15"
            .Height = 40
            .Padding = New Windows.Forms.Padding(0)
            .Margin = New Padding(0)

            .ReadOnly = True
            .Visible = childVis
            .Left = CalDatHeader(enumCalib_Data.Calib_Date).Left
            .Width = CalDatHeader(enumCalib_Data.Calib_Date).Width

            .Top = CalDatHeader(enumCalib_Data.Calib_Date).Top + CalDatHeader(enumCalib_Data.Calib_Date).Height + SysTools.sn(1)
        End With

        ' Lays out members 0 to 14 two per row. Each pass creates i in the left column and i+1 in
        ' the right. Each row sits under CalDat(i-2), and the first row sits under the Calib_Date
        ' box. For example, i=0 places 0 and 1, i=2 places 2 and 3 under CalDat(0), and i=14
        ' places 14 only.
        Dim i As Integer = 0
        Do While (True)
            CalDatHeader(i) = New pnl_SimplePanel
            With CalDatHeader(i)
                .Parent = pnlCalibData
                Set_SimplePanel_New(CalDatHeader(i))
                .Font = eFont.Font("Arial", SysTools.sn(6), FontStyle.Regular)
                .Text = Trim(Replace(System.Enum.GetName(GetType(enumCalib_Data), i), "_", " "))
                .TextAlign = ContentAlignment.BottomLeft
                .Padding = New Windows.Forms.Padding(0, 2, 0, 0)
                .Margin = New Padding(0)
                .ForeColor = Color.Black
                .Tag = Me.Text
                .Height = 18
                .Left = SysTools.sn(1)
                .Visible = childVis
                .Width = (pnlCalibData.Width / 2) - SysTools.sn(2)
                If i = 0 Then
                    .Top = CalDat(15).Top + CalDat(15).Height + x
                Else
                    .Top = CalDat(i - 2).Top + CalDat(i - 2).Height + x
                End If
            End With

            CalDat(i) = New TextBox
            With CalDat(i)
                .Parent = pnlCalibData
                .Font = eFont.Font("Calibri", SysTools.sn(9), FontStyle.Bold)
                .Text = ""
                .Tag = Me.Text
                .Name = i.ToString
                .Height = 40
                .Padding = New Windows.Forms.Padding(0)
                .Margin = New Padding(0)
                .ReadOnly = True
                .Visible = childVis
                .Left = CalDatHeader(i).Left
                .Width = CalDatHeader(i).Width

                .Top = CalDatHeader(i).Top + CalDatHeader(i).Height + SysTools.sn(1)
            End With

            ' Leaving here at 14 keeps slot 15, the Calib_Date box already placed above, from
            ' being recreated as a right-column cell.
            If i = 14 Then Exit Do
            CalDatHeader(i + 1) = New pnl_SimplePanel
            With CalDatHeader(i + 1)
                .Parent = pnlCalibData
                Set_SimplePanel_New(CalDatHeader(i + 1))
                .Font = eFont.Font("Arial", SysTools.sn(6), FontStyle.Regular)
                .Text = Trim(Replace(System.Enum.GetName(GetType(enumCalib_Data), i + 1), "_", " "))
                .TextAlign = ContentAlignment.BottomLeft
                .Padding = New Windows.Forms.Padding(0, 2, 0, 0)
                .Margin = New Padding(0)
                .ForeColor = Color.Black
                .Tag = Me.Text
                .Visible = childVis
                .Height = CalDatHeader(i).Height
                .Left = CalDatHeader(i).Left + CalDatHeader(i).Width + SysTools.sn(2)
                .Width = CalDatHeader(i).Width
                .Top = CalDatHeader(i).Top
            End With

            CalDat(i + 1) = New TextBox
            With CalDat(i + 1)
                .Parent = pnlCalibData
                .Text = ""
                .Font = eFont.Font("Calibri", SysTools.sn(9), FontStyle.Bold)
                .Tag = Me.Text
                .Name = (i + 1).ToString
                .Padding = New Windows.Forms.Padding(0)
                .Margin = New Padding(0)
                .Height = CalDat(i).Height
                .ReadOnly = True
                .Visible = childVis
                .Left = CalDatHeader(i + 1).Left
                .Width = CalDatHeader(i + 1).Width

                .Top = CalDat(i).Top
            End With
            i += 2
        Loop
        ' These four boxes act as a hidden unlock sequence for editing. See Unlock_Data.
        AddHandler CalDat(enumCalib_Data.Rotate_Offset).Click, AddressOf Unlock_Data
        AddHandler CalDat(enumCalib_Data.Calib_Date).Click, AddressOf Unlock_Data
        AddHandler SerialNo.Click, AddressOf Unlock_Data
        AddHandler CalDat(enumCalib_Data.Bumper_Offset).Click, AddressOf Unlock_Data
    End Sub
    Public Sub Unlock_Data(sender As TextBox, e As System.EventArgs)


        ' Maps the clicked box to an unlock slot through its numeric Name minus Bumper_Offset
        ' (12). Bumper_Offset "12" gives 0, Rotate_Offset "13" gives 1, SerialNo "14" gives 2 and
        ' Calib_Date "15" gives 3. Any Name outside 12 to 15 would index past the four flags.
        Dim indx As Integer = CInt(sender.Name) - enumCalib_Data.Bumper_Offset
        unlock(indx) = True
        ' The values unlock only once Rotate_Offset, SerialNo and Calib_Date have all been
        ' clicked, in any order. The serial number becomes editable only if Bumper_Offset was
        ' clicked as well. The flags are only ever set in this file, so the clicks can be spread
        ' out over time.
        For i As Integer = 1 To 3
            If Not unlock(i) Then Exit Sub
            If unlock(0) Then
                SerialNo.ReadOnly = False
            End If
        Next
        LockData(False)
    End Sub
    ''' <summary>
    ''' Expects all 16 CalDat boxes to exist. Write Data is shown only while the values are
    ''' editable.
    ''' </summary>
    Private Sub LockData(status As Boolean)

        For i As Integer = 0 To 15
            CalDat(i).ReadOnly = status
        Next
        If status Then
            but_ManualSave.Visible = False
        Else
            but_ManualSave.Visible = True
        End If
    End Sub
    Private Sub DrawFuncButtons()
        Dim visChildren As Boolean = False
        Dim height As Integer = SysTools.sn(3)

        but_ManualSave = New but_SimpleButton
        With but_ManualSave
            .Parent = pnlCalibData
            Set_FunctionButton_New(but_ManualSave)
            .Visible = True
            .Enabled = False
            .Text = "Write Data"
            .Left = SysTools.sn(2)
            .Width = pnlCalibData.Width - .Left * 2
            .Height = SysTools.sn(30)
            .Top = CalDat(14).Top + CalDat(14).Height + SysTools.sn(10)
            AddHandler .ButMouseUp, AddressOf WriteData

            ' Hidden until Unlock_Data calls LockData(False).
            .Visible = False ' Default.
        End With
        pnlCalibData.Height = but_ManualSave.Top + but_ManualSave.Height + height

        but_Test = New but_SimpleButton
        With but_Test
            .Parent = Me
            Set_FunctionButton_New(but_Test)
            .Visible = True
            .Width = pnlCalibData.Width
            .Height = SysTools.sn(40)
            .Enabled = False
            .Text = "Test Calib Points"
            .Tag = "Test"
            .HelpIndex = .Text
            .Left = SysTools.sn(20)
            .Top = SystemSettings.frmPageHeight - .Height - SysTools.sn(20)
            .AuthTask = EnumPermission.CalibrateDeck
            AddHandler .ButMouseUp, AddressOf StartTest
        End With

        but_Calibrate = New but_SimpleButton
        With but_Calibrate
            .Parent = Me
            Set_FunctionButton_New(but_Calibrate)
            .Visible = True
            .Width = pnlCalibData.Width
            .Height = SysTools.sn(40)
            .Enabled = False
            .Text = "Calibrate Deck"
            .Tag = "Start"
            .HelpIndex = .Text
            .Left = SysTools.sn(20)
            .Top = but_Test.Top - .Height - SysTools.sn(10)
            .AuthTask = EnumPermission.CalibrateDeck
            AddHandler .ButMouseUp, AddressOf Calibrate
        End With

        Dim drawControls As Boolean = False
        ' The option panel and the axis buttons are created only once. drawControls makes sure the
        ' handlers below are never added twice.
        If pnlOption_Holder Is Nothing Then
            drawControls = True
            pnlOption_Holder = New pnl_SimplePanel
            With pnlOption_Holder
                .Parent = Me
                Set_SimplePanel_New(pnlOption_Holder)
                .BorderShow = True
                .BorderWidth = SysTools.sn(1)
                .BorderFillBlend = New DaltaraControlClass({Skin.DarkOrange, Skin.DarkOrange}, {CSng(0), 1})
                .Corners.All = SysTools.sn(15)
                .TextMargin = New Padding(0)
                .TextAlign = ContentAlignment.TopCenter
                .Width = pnlCalibData.Width + SysTools.sn(10)
                .Left = SysTools.sn(15)
                .Top = DeckSpace.Top
                .Height = 300
                .Text = "Calibration Options"
                .Font = eFont.Font("Arial Narrow", SysTools.sn(12), FontStyle.Regular)
                .ForeColor = Skin.LightBlack
                .Style = pnl_SimplePanel.eStyle.Task
                .AuxSpacePercent = 10
                .AuxFont = eFont.Font("Arial Narrow", SysTools.sn(8), FontStyle.Italic)
                .AuxForeColor = Skin.DarkOrange
                .AuxTextAlign = ContentAlignment.BottomLeft

                .Enabled = False
                .Visible = visChildren
            End With


            pnlbut_Axis_1 = New pnl_SimplePanel
            With pnlbut_Axis_1
                .Parent = pnlOption_Holder
                Set_SimplePanel_New(pnlbut_Axis_1)
                .TextMargin = New Padding(0)
                .TextAlign = ContentAlignment.TopCenter
                .Left = SysTools.sn(5)
                .Width = pnlOption_Holder.Width - .Left * 2
                .Top = SysTools.sn(25)
                .Height = SysTools.sn(80)
                .Text = "Axis calibration"
                .Font = eFont.Font("Arial Narrow", SysTools.sn(10), FontStyle.Regular)
                .ForeColor = Skin.DarkGray
                .Enabled = True
                .Visible = visChildren
            End With
            pnlOption_Holder.Refresh()

            but_Axis(CalibAxis.XY) = "50,1, X and Y Axis,L," & EnumPermission.CalibrateDeck.ToString

            but_Axis(CalibAxis.Z) = "50,1,Z Axis,L," & EnumPermission.CalibrateDeck.ToString

            ' The start and end indexes (0–1, 2–3 and 4–5 across the three strips) pick both the
            ' but_Axis entries and the butAxis slots. They must stay aligned with the CalibAxis
            ' values.
            FunctionButtons.CreateVerticalFunctionStrip_New(pnlbut_Axis_1, but_Axis, butAxis, Declarations.MeasureType.Percentage, 0, 1, 0, SysTools.sn(20), 0, 0)


            pnlbut_Axis_2 = New pnl_SimplePanel
            With pnlbut_Axis_2
                .Parent = pnlOption_Holder
                Set_SimplePanel_New(pnlbut_Axis_2)
                .TextMargin = New Padding(0)
                .TextAlign = ContentAlignment.TopCenter
                .Left = SysTools.sn(5)
                .Width = pnlOption_Holder.Width - .Left * 2
                .Top = pnlbut_Axis_1.Top + pnlbut_Axis_1.Height + SysTools.sn(10)
                .Height = SysTools.sn(80)
                .Text = "Tool Rack Calibration"
                .Font = eFont.Font("Arial Narrow", SysTools.sn(10), FontStyle.Regular)
                .ForeColor = Skin.DarkGray
                .Enabled = True
                .Visible = visChildren
            End With

            but_Axis(CalibAxis.TY) = "50,1,Tool Y Position,L," & EnumPermission.CalibrateDeck.ToString

            but_Axis(CalibAxis.TZ) = "50,1,Tool Z position,L," & EnumPermission.CalibrateDeck.ToString

            FunctionButtons.CreateVerticalFunctionStrip_New(pnlbut_Axis_2, but_Axis, butAxis, Declarations.MeasureType.Percentage, 2, 3, 0, SysTools.sn(20), 0, 0)

            pnlbut_Axis_3 = New pnl_SimplePanel
            With pnlbut_Axis_3
                .Parent = pnlOption_Holder
                Set_SimplePanel_New(pnlbut_Axis_3)
                .ColorFillSolid = Color.Transparent
                .BorderShow = False
                .TextMargin = New Padding(0)
                .TextAlign = ContentAlignment.TopCenter
                .Left = SysTools.sn(5)
                .Width = pnlOption_Holder.Width - .Left * 2
                .Top = pnlbut_Axis_2.Top + pnlbut_Axis_2.Height + SysTools.sn(10)
                .Height = SysTools.sn(80)
                .Text = "Foot Calibration"
                .Font = eFont.Font("Arial Narrow", SysTools.sn(10), FontStyle.Regular)

                .ForeColor = Skin.DarkGray
                .Enabled = True
                .Visible = visChildren
            End With

            but_Axis(CalibAxis.B) = "50,1,Foot Bumper,L," & EnumPermission.CalibrateDeck.ToString

            but_Axis(CalibAxis.R) = "50,1,Foot Rotation,L," & EnumPermission.CalibrateDeck.ToString

            FunctionButtons.CreateVerticalFunctionStrip_New(pnlbut_Axis_3, but_Axis, butAxis, Declarations.MeasureType.Percentage, 4, 5, 0, SysTools.sn(20), 0, 0)

            pnlOption_Holder.Height = pnlbut_Axis_3.Top + pnlbut_Axis_3.Height + SysTools.sn(10)
        End If
        If drawControls Then
            For but_ As Integer = CalibAxis.XY To CalibAxis.R
                butAxis(but_).HLStyle = but_SimpleButton.eHLStyle.None
                butAxis(but_).Enabled = False
                butAxis(but_).AuthTask = EnumPermission.CalibrateDeck
                AddHandler butAxis(but_).ButCLick, AddressOf ButAxis_Click
            Next

            ' The initial selection comes from the axis choice stored in the calibration object.
            butAxis(0).HLState = Calibration.Instance.Calibrate_XY_Axis
            butAxis(1).HLState = Calibration.Instance.Calibrate_Z_Axis
            butAxis(2).HLState = Calibration.Instance.Calibrate_ToolRack_Y
            butAxis(3).HLState = Calibration.Instance.Calibrate_ToolRack_Z
            butAxis(4).HLState = Calibration.Instance.Calibrate_Bumper
            butAxis(5).HLState = Calibration.Instance.Calibrate_Rotate

        End If
        CheckPreRunProbe()

    End Sub
    Private Sub ButAxis_Click(Sender As but_SimpleButton, e As System.EventArgs)
        If Sender.HLState = False Then
            Sender.HLState = True
        Else
            Sender.HLState = False
        End If
        Sender.Refresh()
        CheckPreRunProbe()
        but_Calibrate.Enabled = CheckCanCalibrate()

    End Sub
    Private Sub CheckPreRunProbe()
        ' The star labels and the hint are only refreshed while the probe state is Unknown. Once
        ' the probe state is known, the labels keep whatever text they already have.
        If daltaRaSampler.Instance.ProbeInstalled <> daltaRaSampler.ProbeInstall.Unknown Then
            Exit Sub
        End If

        Dim ProtrudedProbeCount As Integer = 0

        If butAxis(CalibAxis.Z).HLState Then
            butAxis(CalibAxis.Z).Text = "Z Axis *"
            ProtrudedProbeCount += 1
        Else
            butAxis(CalibAxis.Z).Text = "Z Axis"
        End If
        If butAxis(CalibAxis.B).HLState Then
            butAxis(CalibAxis.B).Text = "Foot Bumper *"
            ProtrudedProbeCount += 1
        Else
            butAxis(CalibAxis.B).Text = "Foot Bumper"
        End If
        If butAxis(CalibAxis.R).HLState Then
            butAxis(CalibAxis.R).Text = "Foot Rotation *"
            ProtrudedProbeCount += 1
        Else
            butAxis(CalibAxis.R).Text = "Foot Rotation"
        End If

        If ProtrudedProbeCount > 0 Then
            ' Z, Foot Bumper and Foot Rotation run without the probe. If XY or a tool-rack axis is
            ' also selected, the probe must come out part way through the run, otherwise before it
            ' starts.
            If butAxis(CalibAxis.XY).HLState Or butAxis(CalibAxis.TY).HLState Or butAxis(CalibAxis.TZ).HLState Then
                Me.pnlOption_Holder.AuxText = "   * requires removal of calibration" & vbCrLf & "     probe during procedure"
            Else
                Me.pnlOption_Holder.AuxText = "   * requires removal of calibration" & vbCrLf & "     probe before starting proceure"
            End If

            ' Grows the panel by sn(35), against sn(10) below, so the two-line aux text has room.
            Me.pnlOption_Holder.Height = Me.pnlbut_Axis_3.Top + Me.pnlbut_Axis_3.Height + SysTools.sn(35)
        Else
            butAxis(CalibAxis.R).Text = "Foot Rotation"
            Me.pnlOption_Holder.AuxText = ""
            Me.pnlOption_Holder.Height = Me.pnlbut_Axis_3.Top + Me.pnlbut_Axis_3.Height + SysTools.sn(10)
        End If

    End Sub
    ''' <summary>
    ''' True when at least one axis is both enabled and selected. The result is also kept in
    ''' m_canCalibrate.
    ''' </summary>
    Private Function CheckCanCalibrate() As Boolean
        m_canCalibrate = False
        For i As Integer = 0 To butAxis.Count - 1
            If butAxis(i).Enabled And butAxis(i).HLState Then
                m_canCalibrate = True
                Exit For
            End If
        Next
        Return m_canCalibrate
    End Function
    Private Sub DrawDeck()
        Dim spacing As Integer = 220
        Dim deckSpaceHeight As Integer = SysTools.sn(220)
        Dim deckSpaceWidth As Integer = -1

        borderwidth = SysTools.sn(2)
        If Not deckSpaceWidth = -1 Then
            'deck width is set
            deckSpaceWidth += (borderwidth * 4)
            DeckScaleFactor = CSng(deckSpaceWidth / 1100)
            deckSpaceHeight = sd(440) + (borderwidth * 4)
        ElseIf Not deckSpaceHeight = -1 And deckSpaceWidth = -1 Then
            'deck height is set
            deckSpaceHeight += (borderwidth * 4)
            ' The scale comes from the available height. For example, with sn(220) = 220 and a
            ' border width of 2, the height becomes 228, the factor is 228 / 440 ≈ 0.518 and
            ' sd(1100) ≈ 570. sd() returns 0 until this line has run, so DrawDeck must run before
            ' anything else that sizes controls.
            DeckScaleFactor = CSng(deckSpaceHeight / 440)
            deckSpaceWidth = sd(1100) + (borderwidth * 4)
        End If

        ' Centres the deck horizontally at a fixed top of 200 pixels.
        Dim loc As New Point(CInt(SystemSettings.frmPageWidth / 2) - CInt(deckSpaceWidth / 2), 200)
        If IsNothing(DeckSpace) Then
            DeckSpace = New pnl_SimplePanel
            With DeckSpace
                .Parent = Me
                Set_SimplePanel_New(DeckSpace)
                .ColorFillSolid = Skin.DeckGraphics.Deck_Monument
                .BorderShow = True
                .BorderWidth = borderwidth
                .BorderFillBlend = New DaltaraControlClass({Skin.DeckGraphics.Deck_Monument, Skin.DeckGraphics.Deck_Monument}, {CSng(0), 1})
                .Corners.All = sd(32)
                .ForeColor = Color.White
                .Visible = True
            End With
        End If
        With DeckSpace
            .Top = loc.Y
            .Left = loc.X
            .Width = deckSpaceWidth
            .Height = deckSpaceHeight
        End With

        DeckSpace.BringToFront()
        DeckSpace.Update()
        ' Other drawing code positions against TopView_XZero and TopView_YZero. Both must be set
        ' before anything is drawn on the deck.
        gRun.TopView_XZero = sd(spacing)

        DeckSpace.Update()
        If IsNothing(DeckHolder) Then
            DeckHolder = New pnl_SimplePanel
        End If
        With DeckHolder
            .Parent = DeckSpace
            Set_SimplePanel_New(DeckHolder)
            .ColorFillSolid = Color.FromArgb(20, 20, 20)
            .BorderShow = False
            .BorderWidth = 0
            .Visible = False
        End With
        With DeckHolder
            .Corners.All = sd(32)
            .Top = borderwidth * 2
            .Width = sd(1100)
            .Left = borderwidth * 2
            .Height = sd(440)

        End With

        DeckHolder.BringToFront()
        DeckHolder.Update()
        If IsNothing(Deck) Then
            Deck = New pnl_SimplePanel
        End If
        With Deck
            .Parent = DeckHolder
            Set_SimplePanel_New(Deck)
            .ColorFillSolid = Skin.DeckGraphics.Deck_Monument
            .BorderShow = False
            .BorderWidth = 0
            .Corners.All = 0
            .TextAlign = ContentAlignment.MiddleCenter
            .Font = eFont.Font("Calibri", SysTools.sn(11), FontStyle.Bold)
            .ForeColor = Color.White
            .BringToFront()
            .Visible = True
        End With

        With Deck
            ' The deck area is 880 × 330 units, i.e. 16 positions of 55. It is placed 220 units
            ' from the holder's left edge and 50 units above its bottom edge.
            .Size = New Size(sd(880), sd(330))
            .Location = New Point(gRun.TopView_XZero, DeckHolder.Height - .Height - sd(50))
        End With

        If IsNothing(pnlWashStation) Then
            pnlWashStation = New pnl_SimplePanel
        End If
        With pnlWashStation
            .Parent = DeckHolder


            Set_SimplePanel_New(pnlWashStation)
            .BorderWidth = 1
            .BorderShow = True
        End With
        With pnlWashStation
            .Height = sd(40)
            .Width = sd(40)
            ' Wash_X and Wash_Y come in deck units from the settings. Subtracting half the panel
            ' size centres the station on that point.
            .Left = gRun.TopView_XZero + sd(SysData.UofW.Settings.GetSingle("Wash_X").SingleValue) - (pnlWashStation.Width / 2)
            .Top = Deck.Top + sd(SysData.UofW.Settings.GetSingle("Wash_Y").SingleValue) - (pnlWashStation.Height / 2)
            .BringToFront()
        End With

        If IsNothing(WashPort) Then
            WashPort = New but_TubeButton
        End If
        With WashPort
            .Parent = pnlWashStation
            Button_Settings.Set_TubeButton(WashPort)
            .BorderWidth = 0
            .BorderShow = False
            .ColorFillSolid = Color.White
        End With
        With WashPort
            .Height = sd(7)
            .Width = sd(7)
            .Left = (pnlWashStation.Width - .Width) / 2
            .Top = (pnlWashStation.Height - .Height) / 2
        End With


        If IsNothing(WastePort) Then
            WastePort = New but_TubeButton
        End If
        With WastePort
            .Parent = pnlWashStation
            Button_Settings.Set_TubeButton(WastePort)
            .BorderWidth = 0
            .BorderShow = False
            .ColorFillSolid = Color.White
        End With
        With WastePort
            .Height = sd(7)
            .Width = sd(7)
            .Left = (pnlWashStation.Width - .Width) / 2
            .Top = CInt((pnlWashStation.Height - .Height) / 2) + sd(10)
        End With

        ' The position labels 1 to 16 are built only once, one per 55-unit column.
        If IsNothing(MatMarker) Then

            MatMarker = New TableLayoutPanel
            Dim w As Integer = sd(55)
            With MatMarker
                .Parent = DeckHolder
                .Dock = DockStyle.None
                .Left = sd(spacing)
                .Top = Deck.Top + Deck.Height + SysTools.sn(1)
                .Width = sd(880)
                .Height = DeckHolder.Height - .Top
                .RowCount = 1
                .ColumnCount = 16
                .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                For i As Integer = 0 To 15
                    .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, w))
                Next

                .CellBorderStyle = TableLayoutPanelCellBorderStyle.None
                .BackColor = Color.Transparent
                .Visible = True
            End With

            For i As Integer = 0 To 15
                PosLabel(i) = New pnl_SimplePanel
                With PosLabel(i)
                    Set_SimplePanel_New(PosLabel(i))
                    .TextAlign = ContentAlignment.MiddleLeft
                    .Font = eFont.Font("Arial", SysTools.sn(6), FontStyle.Regular)
                    .Text = (i + 1).ToString
                    MatMarker.Controls.Add(PosLabel(i), i, 0)
                    .Name = 3
                End With
            Next
        End If
        pnl_TopviewToolRack = New pnl_SimplePanel
        With pnl_TopviewToolRack
            .Parent = DeckHolder
            Set_SimplePanel_New(pnl_TopviewToolRack)
            .Left = gRun.TopView_XZero

            .Top = 0
            .Height = Deck.Top
            .Width = sd(800)
            .Corners.All = 0
        End With
        gRun.TopView_XZero = sd(spacing)

        gRun.TopView_YZero = Deck.Top

        DeckSpace.BringToFront()
        ResumeLayout()

    End Sub
    Public Sub Write_CalibData(txt As String)
        DataDisp.AppendText(txt)
    End Sub

    Public Sub RunTime_Clock(status As Boolean)
        If status Then
            startTime = Now()
            runTimer.Enabled = True
        Else
            runTimer.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' DataDisp exists only after the first call with True, so Write_CalibData must not run before
    ''' that.
    ''' </summary>
    Private Sub DisplayCalibDataPanel(status As Boolean)
        If status Then
            If IsNothing(DataDispHolder) Then
                DataDispHolder = New but_Button
                With DataDispHolder
                    .Parent = Me
                    Button_Settings.Set_BlankPanel(DataDispHolder)
                    .Left = DeckSpace.Left
                    .Width = DeckSpace.Width
                    .Top = DeckSpace.Top + DeckSpace.Height + SysTools.sn(15)
                    .Height = Me.Height - .Top - SysTools.sn(20)
                    .BorderWidth = SysTools.sn(1)
                    .Margin = New Padding(SysTools.sn(10), SysTools.sn(2), 0, 0)
                    .BorderShow = True
                    .Font = eFont.Font("Calibri", SysTools.sn(10), FontStyle.Regular)
                    .ForeColor = Color.Orange
                    .Text = "     Calibration Data"
                    .TextAlign = ContentAlignment.TopCenter
                    .ColorFillSolid = Color.Black
                    .Corners.All = SysTools.sn(14)
                    .Visible = False
                End With
                DataDisp = New TextBox
                With DataDisp
                    .Parent = DataDispHolder
                    .Left = SysTools.sn(8)
                    .Width = DataDispHolder.Width - .Left * 2
                    .Top = SysTools.sn(25)
                    .Height = DataDispHolder.Height - .Top - .Left
                    .ReadOnly = True
                    .Multiline = True
                    .ScrollBars = ScrollBars.Vertical
                    .BorderStyle = Windows.Forms.BorderStyle.None
                    .Font = eFont.Font("Calibri", SysTools.sn(10), FontStyle.Regular)
                    .BackColor = Color.Black
                    .ForeColor = Color.White
                End With
            End If
            DataDispHolder.Visible = True
        ElseIf Not status Then
            If Not IsNothing(DataDispHolder) Then
                DataDispHolder.Visible = False
            End If
        End If

    End Sub
    ''' <summary>
    ''' Maps CalibMode to button states. None disables both buttons while a step is busy. Calib
    ''' turns Calibrate into Stop. Test turns Test into End Test. In full-calibration mode Test is
    ''' always disabled. When disconnected, every action is disabled.
    ''' </summary>
    Private Sub UpdateButtons()
        If daltaRa.Sampler.daltaRaSampler.Instance.IsConnected Then
            If FullCalib Then
                but_Calibrate.Text = "Calibrate Deck"
                but_Calibrate.Tag = "Start"
                but_Calibrate.Enabled = CalibAllowed
                but_Test.Text = "Test Calib Points"
                but_Test.Tag = "Test"
                but_Test.Enabled = False
            Else
                If CalibMode = Calib_Mode.Start Then
                    but_Calibrate.Text = "Calibrate Deck"
                    but_Calibrate.Tag = "Start"
                    but_Calibrate.Enabled = CalibAllowed

                    but_Test.Text = "Test Calib Points"
                    but_Test.Tag = "Test"
                    but_Test.Enabled = TestAllowed

                ElseIf CalibMode = Calib_Mode.None Then
                    but_Calibrate.Enabled = False
                    but_Test.Enabled = False

                ElseIf CalibMode = Calib_Mode.Calib Then
                    but_Calibrate.Text = "Stop Calibration"
                    but_Calibrate.Tag = "Stop"
                    but_Calibrate.Enabled = True
                    but_Test.Enabled = False
                ElseIf CalibMode = Calib_Mode.Test Then
                    but_Calibrate.Enabled = False
                    but_Test.Text = "End Test Calib Points"
                    but_Test.Tag = "EndTest"
                    but_Test.Enabled = True
                End If

            End If

            pnlOption_Holder.Enabled = True
            ' Write Data is enabled only once calibration data has been loaded from the
            ' instrument.
            but_ManualSave.Enabled = DirectCast((daltaRa.Sampler.Calibration.Instance), daltaRa.Sampler.Calibration).CalibDataLoaded
        Else
            but_Test.Enabled = False
            but_Calibrate.Enabled = False

            pnlOption_Holder.Enabled = False
            but_ManualSave.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' Start is the idle state. None means an operation is in progress.
    ''' </summary>
    Private Enum Calib_Mode
        None
        Start
        Calib
        Test
    End Enum

    ''' <summary>
    ''' Mat index 0 sits at column 0 (position 1) and is double width with the post. Mat index 1
    ''' sits at column 14 (position 15). This matches the deck text "position 1 and 15".
    ''' </summary>
    Private Sub Install_CalibMats()
        If CalibDataWriter.usingCalibrationPost Then
            DrawCalibMats(0, 4, 0, True)
        Else
            DrawCalibMats(0, 3, 0)
        End If
        DrawCalibMats(1, 2, 14)
    End Sub
    ''' <summary>
    ''' The markers start hidden; UpdateCalibDisplay shows one at a time. Pos1 and Pos5 share the
    ''' same spot. x2 is 14 columns to the right of x1.
    ''' </summary>
    Public Sub DrawCalibPoints()
        Dim w As Integer = sd(4)
        Dim x As Integer = Deck.Left
        Dim y As Integer = Deck.Top
        Dim ss As Integer = sd(110) - (w * 2)
        Dim h As Integer = sd(55)
        Dim x1 As Integer = x + w
        Dim x2 As Integer = x + w + 14 * sd(55)
        Dim y1 As Integer = y + w
        Dim y2 As Integer = y + Deck.Height - w - h

        Dim cc As Integer = 3 'Corners
        Dim zf As Font = eFont.Font("Arial Narrow", SysTools.sn(8), FontStyle.Regular)
        Dim zb As Color = Color.Yellow
        Dim zf_c As Color = Color.Black
        Dim zb_c As Color = Color.Orange

        Dim bs As Boolean = True
        For i As Integer = 1 To totalCalibPoints
            Calibpoint(i) = New but_SimpleButton
            With Calibpoint(i)
                .Parent = DeckHolder
                Skin_1.Set_SimpleButton_New(Calibpoint(i), Color.Yellow)
                .HLStyle = but_SimpleButton.eHLStyle.Normal
                .Corners.All = cc
                .Font = zf
                .BorderShow = bs
                .ColorFillSolid = zb
                .ForeColor = zf_c
                .Width = ss
                .Height = h
                .BringToFront()
                .Visible = False
            End With
        Next
        If CalibDataWriter.usingCalibrationPost Then
            x1 = x + (w * 2)
        End If
        With Calibpoint(1)
            .Left = x1
            .Top = y1
            .Tag = Calib.CalibPos.Pos1
        End With
        With Calibpoint(2)
            .Left = x1
            .Top = y2
            .Tag = Calib.CalibPos.Pos2
        End With
        With Calibpoint(3)
            .Left = x2
            .Top = y2
            .Tag = Calib.CalibPos.Pos3
        End With
        With Calibpoint(4)
            .Left = x2
            .Top = y1
            .Tag = Calib.CalibPos.Pos4
        End With
        With Calibpoint(5)
            .Left = x1
            .Top = y1
            .Tag = Calib.CalibPos.Pos5
        End With
        With Calibpoint(6)
            .Left = x + CInt(sd(85) - (ss / 2))
            .Top = sd(2)
            .Tag = Calib.CalibPos.Pos6
        End With
        With Calibpoint(7)
            .Left = sd(110) - (ss / 2)
            .Top = y + (2 * sd(55)) - h
            .Tag = Calib.CalibPos.Pos7
            .Width = sd(110)
        End With
        With Calibpoint(8)
            .Left = sd(110) - (ss / 2)
            .Top = y + (4 * sd(55))
            .Tag = Calib.CalibPos.Pos8
            .Width = sd(110)
        End With
        With Calibpoint(10)
            .Left = x + w + sd(110)
            .Top = CInt(((y2 - y1) / 2) + sd(55))
            .Tag = Calib.CalibPos.Pos10
        End With
        With Calibpoint(9)
            .Left = CInt(x1 + w)
            .Top = CInt(((y2 - y1) / 2) + sd(55))
            .Tag = Calib.CalibPos.Pos9
        End With

    End Sub
    ''' <summary>
    ''' testpos is in deck units and must match the X values used in TestThePoint. The buttons are
    ''' parented to DeckSpace, so the DeckHolder and Deck offsets are added to their positions.
    ''' </summary>
    Private Sub DrawTestPoints(status As Boolean)
        Dim testpos As Single
        If CalibDataWriter.usingCalibrationPost Then
            testpos = 220
        Else
            testpos = 110
        End If
        If status Then
            Dim x1 As Integer = DeckHolder.Left + Deck.Left
            Dim y1 As Integer = DeckHolder.Top + Deck.Top
            Dim w As Integer = sd(60)
            Dim cor As Integer = 0
            testpoint(1) = New but_SimpleButton
            With testpoint(1)
                .Parent = DeckSpace
                Skin_1.Set_SimpleButton_New(testpoint(1), Color.LimeGreen)
                .Corners.All = cor
                .HLStyle = but_SimpleButton.eHLStyle.List
                .BorderShow = True
                .ColorFillSolid = Color.Black
                .HLColorClickSolid = Color.Green
                .Left = x1 + sd(testpos) - w / 2
                .Top = y1 - w / 2
                .Width = w
                .Height = w
                .BringToFront()
                .Tag = Calib.CalibPos.Pos1
                .Text = "BL"
                .AuthTask = EnumPermission.CalibrateDeck
                AddHandler .ButMouseUp, AddressOf TestThePoint
            End With

            testpoint(2) = New but_SimpleButton
            With testpoint(2)
                .Parent = DeckSpace
                Skin_1.Set_SimpleButton_New(testpoint(2), Color.LimeGreen)
                .Corners.All = cor
                .HLStyle = but_SimpleButton.eHLStyle.List
                .BorderShow = True
                .ColorFillSolid = Color.Black
                .HLColorClickSolid = Color.Green
                .Left = x1 + sd(testpos) - w / 2
                .Top = y1 + Deck.Height - w / 2
                .Width = w
                .Height = w
                .BringToFront()
                .Tag = Calib.CalibPos.Pos2
                .Text = "FL"
                .AuthTask = EnumPermission.CalibrateDeck
                AddHandler .ButMouseUp, AddressOf TestThePoint
            End With

            testpoint(3) = New but_SimpleButton
            With testpoint(3)
                .Parent = DeckSpace
                Skin_1.Set_SimpleButton_New(testpoint(3), Color.LimeGreen)
                .Corners.All = cor
                .HLStyle = but_SimpleButton.eHLStyle.List
                .BorderShow = True
                .ColorFillSolid = Color.Black
                .HLColorClickSolid = Color.Green
                .Left = x1 + Deck.Width - sd(testpos) - w / 2
                .Top = y1 + Deck.Height - w / 2
                .Width = w
                .Height = w
                .BringToFront()
                .Tag = Calib.CalibPos.Pos3
                .Text = "FR"
                .AuthTask = EnumPermission.CalibrateDeck
                AddHandler .ButMouseUp, AddressOf TestThePoint
            End With

            testpoint(4) = New but_SimpleButton
            With testpoint(4)
                .Parent = DeckSpace
                Skin_1.Set_SimpleButton_New(testpoint(4), Color.LimeGreen)
                .Corners.All = cor
                .HLStyle = but_SimpleButton.eHLStyle.Normal
                .BorderShow = True
                .ColorFillSolid = Color.Black
                .HLColorClickSolid = Color.Green
                .Left = x1 + Deck.Width - sd(testpos) - w / 2
                .Top = y1 - w / 2
                .Width = w
                .Height = w
                .BringToFront()
                .Tag = Calib.CalibPos.Pos4
                .Text = "BR"
                .AuthTask = EnumPermission.CalibrateDeck
                AddHandler .ButMouseUp, AddressOf TestThePoint
            End With

            testpoint(10) = New but_SimpleButton
            With testpoint(10)
                .Parent = DeckSpace
                Skin_1.Set_SimpleButton_New(testpoint(10), Color.LimeGreen)
                .Corners.All = cor
                .HLStyle = but_SimpleButton.eHLStyle.Normal
                .BorderShow = True
                .ColorFillSolid = Color.Black
                .HLColorClickSolid = Color.Green
                .Left = x1 + (sd(testpos) * 1.5) - (w / 2)
                .Top = y1 + (Deck.Height / 2) - (w / 2)
                .Width = w
                .Height = w
                .BringToFront()
                .Tag = Calib.CalibPos.Pos10
                .Text = "P"
                .AuthTask = EnumPermission.CalibrateDeck
                ' The post test point only appears when the post was chosen.
                If CalibDataWriter.usingCalibrationPost Then
                    .Visible = True
                Else
                    .Visible = False
                End If
                AddHandler .ButMouseUp, AddressOf TestThePoint
            End With

            Deck.Text = "X, Y and Z position calibration " & vbCrLf & "can be tested by selecting one of " & vbCrLf & "the five test points"
        Else
            ' The buttons are disposed and set to Nothing, so each entry into test mode creates
            ' new buttons with new handlers.
            Deck.Text = ""
            If Not IsNothing(testpoint(1)) Then
                testpoint(1).Visible = False
                testpoint(1).Dispose()
                testpoint(1) = Nothing
            End If
            If Not IsNothing(testpoint(4)) Then
                testpoint(4).Visible = False
                testpoint(4).Dispose()
                testpoint(4) = Nothing
            End If
            If Not IsNothing(testpoint(2)) Then
                testpoint(2).Visible = False
                testpoint(2).Dispose()
                testpoint(2) = Nothing
            End If
            If Not IsNothing(testpoint(3)) Then
                testpoint(3).Visible = False
                testpoint(3).Dispose()
                testpoint(3) = Nothing
            End If
            If Not IsNothing(testpoint(10)) Then
                testpoint(10).Visible = False
                testpoint(10).Dispose()
                testpoint(10) = Nothing
            End If
        End If

    End Sub

    Private Sub TestThePoint(sender As but_SimpleButton, e As System.EventArgs)
        Dim applycalibApplyCalib As Boolean = daltaRa.Sampler.Calibration.Instance.ApplyCalibration
        ' ApplyCalibration is forced on for the moves and put back to its earlier value in the
        ' Finally. ProcessMode, by contrast, is always reset to NonVerbose, not to its earlier
        ' value.
        Try
            Dim testPos As Calib.CalibPos = sender.Tag

            HighlightTestPoint(testPos)
            If Not daltaRa.Sampler.daltaRaSampler.Instance.IsInitialized Then
                Do_Initialise()
            End If
            ' With footpos 70 and skimpos 2 this is BasePos − 72. The post target below is a
            ' further postHeight (140) less.
            Dim zMaxPos As Single = DeckInfo.BasePos - footpos - skimpos
            'test position must take into account that the actual x,y,z offset is added
            'when position command is executed. So Need to load calibration data before
            'attempting to compute x,y,z points. then need to get x, y with the offset
            'and the judgement of z point must come from the 'csv' log file.

            daltaRa.Sampler.Calibration.Instance.LoadCalibData(True)
            daltaRa.Sampler.Calibration.Instance.ApplyCalibration = True
            CommandBase.ProcessMode = EnumProcessMode.Verbose
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 0, Speed.Z, footpos, Speed.F, , footpos - goffset, Speed.G, , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)


            Dim x As Single
            ' These X values must stay equal to testpos in DrawTestPoints, so the head goes to the
            ' left test points where they are drawn.
            If CalibDataWriter.usingCalibrationPost Then
                x = 220
            Else
                x = 110
            End If
            Dim xposstr As String = String.Empty
            Dim yposstr As String = String.Empty
            Dim pointname As String = String.Empty
            Select Case testPos
                Case Calib.CalibPos.Pos1
                    pointname = moveToTestPoint("Back Left", x, 0, zMaxPos)
                Case Calib.CalibPos.Pos2
                    pointname = moveToTestPoint("Front Left", x, 330, zMaxPos)
                Case Calib.CalibPos.Pos3
                    pointname = moveToTestPoint("Front Right", 770, 330, zMaxPos)
                Case Calib.CalibPos.Pos4
                    pointname = moveToTestPoint("Back Right", 770, 0, zMaxPos)
                Case Calib.CalibPos.Pos10
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, zMaxPos - postHeight - 15, Speed.Z, , , , , , , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
                    pointname = moveToTestPoint("Calibration Post", 165, 165.5, zMaxPos - postHeight)
            End Select
            Dim msgText As String = String.Format("{0}{1}{1}Press 'OK' to continue or 'Test Z' to check the Z calibration", pointname, Environment.NewLine)

            FrmDialog.DisplayMessage(msgText, "Test Z|OK")
            FrmDialog.ShowDialog(Me)
            ' A reply of None runs the Z test. Any other reply ends this point test without
            ' lowering for Z.
            If Msg.dialogReply = Windows.Forms.DialogResult.None Then
                Try
                    AppGlobals.BumperVars.testingZPoint = True
                    TestZpos(sender.Tag)
                Finally
                    AppGlobals.BumperVars.testingZPoint = False
                End Try
                ' TestZpos has just overwritten Zbump with the measured Z, so the 0.1 is taken off
                ' once per test and does not build up.
                Zbump -= 0.1F
                daltaRaSampler.Instance.GetPosition()
                Dim zDif As Single

                ' The variance is in millimetres, and the message also shows it ×1000 as µm. At
                ' the post, the 140 mm post height is added back. For example, if Cal_Z(Zbump) +
                ' FBump comes to BasePos − 140 + 0.05, the result is 0.05 mm, shown as "50 µm".
                zDif = Calibration.Instance.Cal_Z(Zbump) + FBump - DeckInfo.BasePos
                If testPos = Calib.CalibPos.Pos10 Then
                    zDif += postHeight
                End If
                msgText = String.Format("{0}{3}{3}Z position variance is: {1:0.00} mm ({2:00} µm){3}{3}Press 'OK' to continue", zposMsg, zDif, zDif * 1000, Environment.NewLine)
                FrmDialog.DisplayMessage(msgText)
                FrmDialog.ShowDialog(Me)
                If testPos = Calib.CalibPos.Pos10 Then
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, moveZpos - postHeight, Speed.Z, , , , , , , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
                Else
                    MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, moveZpos, Speed.Z, , , , , , , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
                End If
            End If
        Finally
            daltaRa.Commands.CommandBase.ProcessMode = EnumProcessMode.NonVerbose
            daltaRa.Sampler.Calibration.Instance.ApplyCalibration = applycalibApplyCalib
        End Try
    End Sub

    ''' <summary>
    ''' Moves one axis per command, in this order: X, then Y with rotation back to 0, then Z, then
    ''' the piercer drive to footpos − goffset. The returned text is the first line of the point
    ''' dialog.
    ''' </summary>
    Private Function moveToTestPoint(point As String, x As Single, y As Single, z As Single) As String
        MoveCommands.Instance.MultiMove(x, Speed.X, -1000, -1000, -1000, -1000, -1000, -1000, , -1000, -1000, , -1000, -1000, , -1000, -1000, , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
        MoveCommands.Instance.MultiMove(-1000, -1000, y, Speed.Y, -1000, -1000, -1000, -1000, , -1000, -1000, , 0, Speed.R, , -1000, -1000, , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
        MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, z, Speed.Z, -1000, -1000, , -1000, -1000, , -1000, -1000, , -1000, -1000, , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
        MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, -1000, -1000, footpos - goffset, Speed.F, , -1000, -1000, , -1000, -1000, , -1000, -1000, , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
        Dim msgText As String = String.Format(point & " X test position (X = {0}, Y = {1})", x, y)
        Return msgText
    End Function

    ''' <summary>
    ''' Measures Z by bumping down at a fixed XY for each corner. These XY values (55 or 825, 10 or
    ''' 310) differ from the X test positions.
    ''' </summary>
    Private Sub TestZpos(calibpos As Calib.CalibPos)

        If calibpos = Calib.CalibPos.Pos10 Then
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, moveZpos - postHeight, Speed.Z, , , , , , , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
        Else
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, moveZpos, Speed.Z, , , , , , , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
        End If

        MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, , , footpos, Speed.F, , footpos - goffset - 3, Speed.G, , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
        Select Case calibpos
            Case Calib.CalibPos.Pos1
                MoveCommands.Instance.MultiMove(55, Speed.X, 10, Speed.Y, moveZpos, Speed.Z, , , , , , , 0, Speed.R, , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
                zposMsg = String.Format("Back Left Z test position (X = {0}, Y = {1})", 55, 10)
            Case Calib.CalibPos.Pos2
                MoveCommands.Instance.MultiMove(55, Speed.X, 310, Speed.Y, moveZpos, Speed.Z, , , , , , , 0, Speed.R, , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
                zposMsg = String.Format("Front Left Z test position (X = {0}, Y = {1})", 55, 310)
            Case Calib.CalibPos.Pos3
                MoveCommands.Instance.MultiMove(825, Speed.X, 310, Speed.Y, moveZpos, Speed.Z, , , , , , , 0, Speed.R, , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
                zposMsg = String.Format("Front Right Z test position (X = {0}, Y = {1})", 825, 310)
            Case Calib.CalibPos.Pos4
                MoveCommands.Instance.MultiMove(825, Speed.X, 10, Speed.Y, moveZpos, Speed.Z, , , , , , , 0, Speed.R, , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
                zposMsg = String.Format("Back Right Z test position (X = {0}, Y = {1})", 825, 10)
            Case Calib.CalibPos.Pos10
                MoveCommands.Instance.MultiMove(165, Speed.X, 165.5, Speed.Y, moveZpos - postHeight, Speed.Z, , , , , , , 0, Speed.R, , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
                zposMsg = String.Format("Calibration Post Z test position (X = {0}, Y = {1})", 165, 165.5)
        End Select
        Dim f As Single
        ' The current foot position is read back, so both the piercer retraction and the approach
        ' heights follow where the foot really is.
        f = daltaRa.Sampler.daltaRaSampler.Instance.mm_F
        MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, , , , , , f - goffset - 3, Speed.G, , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)

        If calibpos = Calib.CalibPos.Pos10 Then
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, DeckInfo.BasePos - 2 - f - postHeight, Speed.Z, , , , , , , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
            ' The approach runs fast to BasePos − f − 2. It then crawls at speed 2 in "BUMP" mode
            ' towards BasePos − f + 3, giving a 5 mm window in which contact stops the move. At
            ' the post, both targets are a further 140 less.
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, DeckInfo.BasePos + 3 - f - postHeight, 2, , , , , , , , , , , , , , 0, , 0, "BUMP", daltaRa.Sampler.daltaRaSampler.FootMoveMode.CentreOfRotate)
        Else
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, DeckInfo.BasePos - 2 - f, Speed.Z, , , , , , , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, DeckInfo.BasePos + 3 - f, 2, , , , , , , , , , , , , , 0, , 0, "BUMP", daltaRa.Sampler.daltaRaSampler.FootMoveMode.CentreOfRotate)
        End If

        ' The Z and F reached at contact are what the variance in TestThePoint is computed from.
        ' They must be read before the retract below moves the head.
        Zbump = daltaRa.Sampler.daltaRaSampler.Instance.mm_Z
        FBump = daltaRa.Sampler.daltaRaSampler.Instance.mm_F
        daltaRa.Sampler.daltaRaSampler.Instance.ClearCurrentFault()
        If calibpos = Calib.CalibPos.Pos10 Then
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, moveZpos - postHeight, Speed.Z, footpos, Speed.F, , footpos - goffset, Speed.G, , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
        Else
            MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, moveZpos, Speed.Z, footpos, Speed.F, , footpos - goffset, Speed.G, , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)
        End If

        ' Every Z test adds one to the F_Move usage counter.
        daltaRa.Sampler.Usage.Instance.AddValue(daltaRa.Sampler.Usage.Data.F_Move, 1)

    End Sub
    ''' <summary>
    ''' The test points are Nothing outside test mode. The empty Catch lets the call pass then
    ''' without any highlight.
    ''' </summary>
    Private Sub HighlightTestPoint(testpos As Calib.CalibPos)
        Try
            testpoint(1).HLState = False
            testpoint(4).HLState = False

            testpoint(2).HLState = False
            testpoint(3).HLState = False
            testpoint(10).HLState = False
            Select Case testpos
                Case Calib.CalibPos.Pos1
                    testpoint(1).HLState = True
                Case Calib.CalibPos.Pos2
                    testpoint(2).HLState = True
                Case Calib.CalibPos.Pos3
                    testpoint(3).HLState = True
                Case Calib.CalibPos.Pos4
                    testpoint(4).HLState = True
                Case Calib.CalibPos.Pos10
                    testpoint(10).HLState = True
            End Select
        Catch
        End Try
        Refresh()

    End Sub
    Private Sub DrawCalibMats(index As Integer, graphicIndex As Integer, rackPos As Integer, Optional doubleWidth As Boolean = False)
        Try
            TopViewRack(index) = New pnl_SimplePanel
            With TopViewRack(index)
                .BackColor = Color.Gray
                .Parent = Deck
                Set_SimplePanel_New(TopViewRack(index))
                .BorderWidth = 0
                .BorderShow = False
                .Left = rackPos * sd(55)
                .Top = 0
                .Height = sd(330)
                ' A normal mat spans two 55-unit columns; the double-width mat spans four.
                If doubleWidth Then
                    .Width = 2 * sd(55) * 2
                Else
                    .Width = 2 * sd(55)
                End If
                .BackgroundImageLayout = ImageLayout.Stretch
                Dim fn As String = Images.CalibRackImage(graphicIndex)
                .BackgroundImage = Images.SetBitmap(Bitmap.FromFile(fn), Declarations.rackColorTransparent)
            End With
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Sub DrawAccMat()
        Try
            Dim accMat As Object = New pnl_SimplePanel
            With accMat
                .BackColor = Color.Gray
                .Parent = DeckHolder
                Set_SimplePanel_New(accMat)
                .BorderWidth = 0
                .BorderShow = False
                .Left = 0
                .Top = Deck.Top + sd(110)
                .Height = 2 * sd(55)
                .Width = sd(220)
                .BackgroundImageLayout = ImageLayout.Stretch
                Dim fn As String = Images.DefaultAccImage(2, Images.Rack_View.Top)
                .BackgroundImage = Images.SetBitmap(Bitmap.FromFile(fn), Declarations.rackColorTransparent)
            End With
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Sub DrawPageFooter()
        pnlStatus = New pnl_SimplePanel
        With pnlStatus
            .Parent = Me
            .Height = SysTools.pnlStatus_H
            Set_SimplePanel_New(pnlStatus)
            .BorderShow = False
            .Corners.All = 0
            .Left = pnl_Menu.Width
            .Width = Me.Width - .Left
            .Top = Me.Height - .Height
            .Visible = True
            .ForeColor = Color.Transparent
            .Font = eFont.Font("Arial", SysTools.sn(11.0F), FontStyle.Regular)
            .TextAlign = ContentAlignment.TopLeft
            .TextMargin = New Windows.Forms.Padding(SysTools.sn(110), 4, 10, 2)
        End With
        BottomPoint = pnlStatus.Top
        pnlStatusDetails = New pnl_SimplePanel
        With pnlStatusDetails
            .Parent = pnlStatus
            Set_SimplePanel_New(pnlStatusDetails)
            .BorderWidth = SysTools.sn(1)
            .Corners.All = SysTools.sn(20)
            .Left = SysTools.sn(50)
            .Top = SysTools.sn(5)
            .Width = pnlStatus.Width - .Left * 2
            .Height = SysTools.pnlStatus_H - .Top * 2
            .TextAlign = ContentAlignment.MiddleCenter
        End With
        pnlStatusTimer = New but_TubeButton
        With pnlStatusTimer
            .Parent = pnlStatus
            Button_Settings.Set_TubeButton(pnlStatusTimer)
            .BorderWidth = 0
            .Left = SysTools.sn(10)
            .Top = SysTools.sn(5)
            .Height = SysTools.sn(5)
            .Width = SysTools.sn(5)
            .ColorFillSolid = Color.Yellow
            .Visible = False

        End With

    End Sub
    Private Sub WriteData(sender As Object, e As System.EventArgs)

        Try


            ' The serial number is written before any calibration value. A change to it therefore
            ' stays on the instrument even if a conversion below fails.
            If daltaRaSampler.Instance.GetInstrumentSerialNumber() <> SerialNo.Text Then
                daltaRaSampler.Instance.WriteSysSerialNo(SerialNo.Text)
            End If
            ' A value that fails to convert jumps to the Catch before SaveCalibData runs. The
            ' Catch reloads the stored values into Calibration.Instance, and nothing is saved to
            ' the instrument.
            Calibration.Instance.XOffset = CSng(CalDat(enumCalib_Data.X_Offset).Text)
            Calibration.Instance.XGrad = CSng(CalDat(enumCalib_Data.X_Grad).Text)
            Calibration.Instance.YOffset = CSng(CalDat(enumCalib_Data.Y_Offset).Text)
            Calibration.Instance.YGrad = CSng(CalDat(enumCalib_Data.Y_Grad).Text)
            Calibration.Instance.ZOffset = CSng(CalDat(enumCalib_Data.Z_Offset).Text)
            Calibration.Instance.ZGradRear = CSng(CalDat(enumCalib_Data.Z_GradRear).Text)
            Calibration.Instance.ZGradFront = CSng(CalDat(enumCalib_Data.Z_GradFront).Text)
            Calibration.Instance.ZBackToFrontDiff = CSng(CalDat(enumCalib_Data.Z_BackToFrontDiff).Text)
            Calibration.Instance.X_Coeff = CSng(CalDat(enumCalib_Data.X_Coeff).Text)
            Calibration.Instance.Y_Coeff = CSng(CalDat(enumCalib_Data.Y_Coeff).Text)
            Calibration.Instance.ToolRackOffset_Y = CSng(CalDat(enumCalib_Data.ToolRackOffset_Y).Text)
            Calibration.Instance.ToolRackOffset_Z = CSng(CalDat(enumCalib_Data.ToolRackOffset_Z).Text)
            Calibration.Instance.Bumper_Offset = CSng(CalDat(enumCalib_Data.Bumper_Offset).Text)
            Calibration.Instance.Rotate_Offset = CSng(CalDat(enumCalib_Data.Rotate_Offset).Text)
            Calibration.Instance.ToolRackOffset_X = CSng(CalDat(enumCalib_Data.ToolRackOffset_X).Text)
            ' When the box still shows the formatted text of the stored date, that date is kept.
            ' Otherwise CSng needs plain digits, so the box must hold the raw YYMMDD number. Six
            ' digits fit exactly in a Single, which is exact up to 16,777,216.
            If CalDat(enumCalib_Data.Calib_Date).Text <> FormatCalibDate(Calibration.Instance.Calib_Date.ToString()) Then
                Calibration.Instance.Calib_Date = CSng(CalDat(enumCalib_Data.Calib_Date).Text)
            End If
            Calibration.Instance.SaveCalibData()
        Catch ex As Exception
            ' Any failure reloads the stored values and tells the user, with no save.
            DebugHelper.WriteDebugError(ex)
            Try
                Calibration.Instance.LoadCalibData(True)
            Catch reloadEx As Exception
                DebugHelper.WriteDebugError(reloadEx)
            End Try
            FrmDialog.DisplayMessage("Could not write calibration data to the daltaRa" & vbCrLf & ex.Message)
            FrmDialog.ShowDialog(Me)
            Exit Sub
        End Try

    End Sub
    Private Sub Initialise(sender As but_SimpleButton, e As System.EventArgs)
        Do_Initialise()
    End Sub

    ''' <summary>
    ''' SetUnInit forces a full initialisation of all axes with no start position.
    ''' </summary>
    Private Sub Do_Initialise()
        Dim initAxes As daltaRa.Sampler.daltaRaSampler.AxisInit
        Dim startPos As Boolean
        Dim startSpeed As Boolean
        daltaRa.Sampler.daltaRaSampler.Instance.SetUnInit()

        initAxes = daltaRa.Sampler.daltaRaSampler.AxisInit.AllAxes
        startPos = False
        startSpeed = True
        RunCommands.DoInit(Nothing, initAxes, startPos, startSpeed)
        UpdateButtons()

        daltaRa.Sampler.daltaRaSampler.Instance.GetStatus()
        UpdateButtons()
    End Sub

    Private Sub Calibrate(sender As but_SimpleButton, e As System.EventArgs)
        ' In demo mode a calibration runs only with simulation enabled.
        If Mode.IsDemo AndAlso Not CommonSettings.SimulationMode Then
            Dim MSG As String = System.Environment.NewLine & AppGlobals.OFFLINE_MODE_UNAVAILABLE
            Messages.DispMsg(MSG, "OK")
            Exit Sub
        End If

        daltaRa.Sampler.daltaRaSampler.Instance.SetSimulationModeBasedOnDemoMode()
        If ToolManager.Instance.CheckToolEngaged() Then
            Exit Sub
        End If

        Dim hasAborted As Boolean = False
        ' Tag decides between starting and stopping, because UpdateButtons and this handler swap
        ' the Tag between "Start" and "Stop".
        If sender.Tag = "Start" And Not sender.Text = "Aborting..." Then
            CalibMode = Calib_Mode.None
            DrawTestPoints(False)
            sender.Text = "Stop Calibration"
            sender.Tag = "Stop"
            sender.Enabled = False
            but_Test.Enabled = False
            Header_New.HeaderButtons_Enabled(False, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
            Dim st As String = String.Empty
            ' Builds one character per axis in CalibAxis order, "1" meaning the axis is both
            ' selected and enabled. For example, XY and Foot Bumper selected gives "100010".
            For a As Integer = 0 To 5
                If butAxis(a).HLState And butAxis(a).Enabled Then
                    st &= "1"
                Else
                    st &= "0"
                End If
            Next
            daltaRa.Sampler.Calibration.Instance.SetCalibAxis(st)
            AxisButtons_Locked(True)
            sender.Refresh()
            Try
                ' An empty version reply is treated as a lost link, which forces the reconnect
                ' below.
                If daltaRaSampler.Instance.GetVersionNumber = String.Empty Then
                    daltaRa.Sampler.daltaRaSampler.Instance.IsConnected = False
                End If

                If Not daltaRa.Sampler.daltaRaSampler.Instance.IsConnected Then
                    Dim ReturnVal As Integer = RunCommands.ConnectToDaltara(True, True, False, True, True, True)
                    If ReturnVal = CalibLoad.Failed Then
                        ResetCalibrateStart(sender)
                        Exit Sub
                    End If
                End If
                SysTools.WaitDisplay(Me, False)
                Dim calRtn As CalibLoad = daltaRa.Sampler.Calibration.Instance.LoadCalibData()
                If calRtn = CalibLoad.Failed Then
                    ResetCalibrateStart(sender)
                    Exit Sub
                End If

                Dim passed As Boolean
                Dim initAxes As daltaRa.Sampler.daltaRaSampler.AxisInit
                Dim startPos As Boolean
                Dim startSpeed As Boolean
                Dim movePiercer As Object = True
                ' Xor flips the Piercer bit of AllAxes. As long as AllAxes contains that bit,
                ' every axis except the piercer is initialised here.
                initAxes = daltaRa.Sampler.daltaRaSampler.AxisInit.AllAxes Xor daltaRa.Sampler.daltaRaSampler.AxisInit.Piercer
                startPos = True
                startSpeed = True

                passed = RunCommands.DoInit(Nothing, initAxes, startPos, startSpeed, , movePiercer)


                If passed = False Then
                    Header_New.HeaderButtons_Enabled(True, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
                    sender.Text = "Calibrate Deck"
                    sender.Tag = "Start"
                    sender.Enabled = True
                    but_Test.Enabled = True
                    Exit Sub
                End If
                daltaRa.Commands.CommandBase.ProcessMode = EnumProcessMode.Verbose
                Dim ProbeIsFitted As Boolean = False
                Dim title As String = ""
                Dim instruction As String = ""
                Dim ctp As DeckCalibration = New DeckCalibration
                ' Repeats until the probe is detected. Each pass first asks the user to fit it and
                ' then runs Init_R. ctp is reused across passes and is disposed once the probe is
                ' found or the loop is left. In demo mode the probe is marked as installed and the
                ' loop ends at once.
                Do
                    CalibMode = Calib_Mode.None
                    If daltaRaSampler.Instance.ProbeInstalled <> daltaRaSampler.ProbeInstall.Yes Then
                        Dim pnl As pnl_SimplePanel = DeckSpace
                        instruction = "Ensure Calibration Probe is correctly installed"
                        Dim btnReturn As String = "Select 'Cancel' to exit 'Calibrate Deck'"

                        FrmDialog.DisplayFixedMsg(Me, pnl.Left, pnl.Top + pnl.Height + SysTools.sn(9), pnl.Width, SysTools.sn(150), instruction, "Cancel|Ok", ContentAlignment.TopCenter, False, btnReturn)
                        FrmDialog.ShowDialog(Me)
                        If Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then
                            ctp.Dispose()
                            ExitCalib()
                            Exit Sub
                        End If
                        If Not ctp.Init_R(True, True) Then
                            ctp.Dispose()
                            ExitCalib()
                            Exit Sub
                        End If
                    End If
                    ProbeIsFitted = ctp.CheckProbeFitted(, True)
                    If ProbeIsFitted Then
                        ctp.Dispose()
                        ctp = Nothing
                    End If
                    but_Test.Enabled = False
                    but_Calibrate.Enabled = False
                    If Mode.IsDemo Then
                        daltaRaSampler.Instance.ProbeInstalled = daltaRaSampler.ProbeInstall.Yes
                        If ctp IsNot Nothing Then ctp.Dispose()
                        Exit Do
                    End If
                Loop While ProbeIsFitted = False

                ' Runs only after the probe check, because checkCalibPostInstallation uses its own
                ' DeckCalibration object for detection.
                If Not checkCalibPostInstallation(False) Then
                    Exit Sub
                End If

                If daltaRa.Sampler.daltaRaSampler.Instance.IsConnected And daltaRa.Sampler.daltaRaSampler.Instance.IsInitialized Then
                    DisplayCalibDataPanel(True)
                    CalibMode = Calib_Mode.Calib
                    sender.Text = "Stop Calibration"
                    sender.Tag = "Stop"
                    sender.Enabled = True
                    RunCalibration()
                End If
            Catch mex As SamplerException

                hasAborted = True
                Messages.DispMsg("Calibration halted due to the following" & System.Environment.NewLine & "Fault: " & mex.Message & System.Environment.NewLine & "Source: " & mex.StackTrace, "OK", Me)
            Finally
                ' Runs whether the start succeeded, exited early or threw. The command log is
                ' written for every start attempt.
                _commandLogsService.WriteToCommandLogsCSVFile()
            End Try
        ElseIf sender.Tag = "Stop" Then
            sender.Text = "Aborting..."
            sender.Refresh()
            ' Abort is only requested through a flag on the running calibration object. This
            ' handler does not wait for it to stop.
            m_CalibThread.DoAbort = True
            _commandLogsService.WriteToCommandLogsCSVFile()

        End If
    End Sub

    Private Sub ResetCalibrateStart(sender As but_SimpleButton)
        SysTools.WaitDisplay(Me, False)
        Header_New.HeaderButtons_Enabled(True, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
        AxisButtons_Locked(False)
        CalibMode = Calib_Mode.Start
        sender.Text = "Calibrate Deck"
        sender.Tag = "Start"
        sender.Enabled = True
    End Sub

    Private Function checkCalibPostInstallation(testingPoints As Boolean) As Boolean
        Dim CalibrationType As Boolean
        Dim msgText As String

        If CalibDataWriter.usingCalibrationPost Then
            msgText = "The Calibration Post is NOT correctly installed, please install it to continue."
        Else
            CalibrationType = True
            msgText = "The Calibration Post is installed instead of the Adapter Plate, please remove it and place the Adapter Plate to continue."
        End If
        Dim calibPostChecker As DeckCalibration

        ' Compares the detected post with the user's earlier Yes/No answer and repeats until they
        ' agree or the user cancels. Cancel hands the exit to ExitTesting or ExitCalib depending
        ' on the caller. Demo mode skips the check after one pass.
        Do
            CalibMode = Calib_Mode.None
            calibPostChecker = New DeckCalibration
            CalibrationType = calibPostChecker.checkCalibrationPostInstalled()
            calibPostChecker.Dispose()
            but_Test.Enabled = False
            but_Calibrate.Enabled = False
            If Mode.IsDemo Then
                Exit Do
            End If

            If CalibrationType <> CalibDataWriter.usingCalibrationPost Then
                Dim pnl As pnl_SimplePanel = DeckSpace
                Dim btnReturn As String = "Select 'Cancel' to exit 'Calibrate Deck'"

                FrmDialog.DisplayFixedMsg(Me, pnl.Left, pnl.Top + pnl.Height + SysTools.sn(9), pnl.Width, SysTools.sn(150), msgText, "Cancel|Ok", ContentAlignment.TopCenter, False, btnReturn)
                FrmDialog.ShowDialog(Me)
                If Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then
                    If testingPoints Then
                        ExitTesting()
                    Else
                        ExitCalib()
                    End If

                    Return False
                End If
            End If
        Loop While CalibrationType <> CalibDataWriter.usingCalibrationPost

        Return True
    End Function


    Dim m_CalibThread As DeckCalibration
    ''' <summary>
    ''' Any earlier calibration object is disposed before the new one starts. StartAsync returns at
    ''' once, and the run continues in the background.
    ''' </summary>
    Private Sub RunCalibration()
        Header_New.HeaderButtons_Enabled(False, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
        If Not IsNothing(m_CalibThread) Then
            m_CalibThread.Dispose()
            m_CalibThread = Nothing
        End If
        Try
            m_CalibThread = New DeckCalibration
            m_CalibThread.StartAsync(SysSerialNo)
        Catch ex As CommandException
            m_CalibThread.Dispose()
            m_CalibThread = Nothing
        Catch ex As Threading.ThreadAbortException
            m_CalibThread.Dispose()
            m_CalibThread = Nothing
        Catch ex As Exception
        Finally

        End Try
    End Sub
    Public Sub EnableHeaderButtons(enable As Boolean)
        Header_New.HeaderButtons_Enabled(enable, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
    End Sub
    Public Sub UpdateCalibDisplay(pos As String, Optional axis As String = "")
        ' "Start" only refreshes the buttons. Any other name must be a CalibPos member, or
        ' Enum.Parse throws.
        If pos = Calib.CalibPos.Start.ToString Then
            UpdateButtons()
            Exit Sub
        End If
        Dim tmpPos As Calib.CalibPos
        tmpPos = System.Enum.Parse(GetType(Calib.CalibPos), pos)
        For i As Integer = 1 To totalCalibPoints
            If Not IsNothing(Calibpoint(i)) Then
                ' Relies on each CalibPos value equalling its Calibpoint index. Only the marker
                ' for the reported position stays visible.
                If i = tmpPos Then
                    Calibpoint(i).Visible = True
                    ' A leading "#" replaces the whole label. Otherwise the label is the tag name
                    ' plus the axis text on a second line.
                    If axis.StartsWith("#") = True Then
                        Calibpoint(i).Text = Replace(axis, "#", "")
                    Else
                        If axis <> "" Then
                            Calibpoint(i).Text = Replace(Calibpoint(i).Tag.ToString(), "_", " ") & vbCrLf & axis
                        Else
                            Calibpoint(i).Text = Replace(Calibpoint(i).Tag.ToString(), "_", " ")
                        End If

                    End If

                    Calibpoint(i).BringToFront()
                ElseIf i <> tmpPos Or tmpPos = 0 Then
                    Calibpoint(i).Visible = False
                End If
            End If
        Next
        DeckSpace.Refresh()

    End Sub
    Private Sub AxisButtons_Locked(status As Boolean, Optional enabled As Boolean = True)

        For but_ As Integer = CalibAxis.XY To butAxis.Count - 1
            With butAxis(but_)
                butAxis(but_).Locked = status
            End With
        Next
    End Sub
    Private Sub StartTest(sender As Object, e As System.EventArgs)

        If Mode.IsDemo AndAlso Not CommonSettings.SimulationMode Then
            Dim MSG As String = System.Environment.NewLine & AppGlobals.OFFLINE_MODE_UNAVAILABLE
            Messages.DispMsg(MSG, "OK")
            Exit Sub
        End If

        daltaRaSampler.Instance.SetSimulationModeBasedOnDemoMode()

        If ToolManager.Instance.CheckToolEngaged() Then
            Exit Sub
        End If

        ' The system is locked before either branch, including when a test is ended.
        LockCommands.Instance.LockSystem()

        but_Calibrate.Enabled = False

        Try
            If sender.Tag = "EndTest" Then
                daltaRa.Sampler.daltaRaSampler.Instance.Abort()
                ExitTesting()
                but_ManualSave.Enabled = True
                but_Test.Text = "Test Calib Points"
                sender.tag = "Test"
                CalibMode = Calib_Mode.Start
                UpdateButtons()
                ' Ending a test also closes and disposes the whole form.
                Back_Click(Nothing, Nothing)
            ElseIf sender.Tag = "Test" Then
                CalibMode = Calib_Mode.None
                UpdateButtons()
                DisplayCalibDataPanel(False)
                Header_New.HeaderButtons_Enabled(False, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
                pnlOption_Holder.Visible = False
                but_Calibrate.Enabled = False
                but_ManualSave.Enabled = False
                Dim rtn As CalibLoad
                If Not daltaRa.Sampler.daltaRaSampler.Instance.IsConnected Then
                    rtn = RunCommands.ConnectToDaltara(False, False, False, True, True, True)
                End If
                If rtn = CalibLoad.Failed Then

                    m_workflowController.State = EnumRunState.Homed
                    Exit Sub
                End If
                Dim passed As Boolean
                Dim initAxes As daltaRa.Sampler.daltaRaSampler.AxisInit
                Dim startPos As Boolean
                Dim startSpeed As Boolean


                initAxes = daltaRa.Sampler.daltaRaSampler.AxisInit.AllAxes Xor daltaRa.Sampler.daltaRaSampler.AxisInit.Piercer
                startPos = False
                startSpeed = True
                passed = RunCommands.DoInit(Nothing, initAxes, startPos, startSpeed)

                If passed = False Then
                    but_Calibrate.Enabled = True
                    but_Test.Enabled = True
                    Header_New.HeaderButtons_Enabled(True, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
                    Exit Sub
                End If
                daltaRa.Sampler.daltaRaSampler.Instance.GetStatus(True)
                If Not daltaRa.Sampler.daltaRaSampler.Instance.IsInitialized Then
                    ExitTesting()
                    Exit Sub
                End If
                daltaRa.Commands.CommandBase.ProcessMode = EnumProcessMode.Verbose
                Dim ProbeIsFitted As Boolean = True
                Dim instruction As String = ""
                AppGlobals.BumperVars.checkingProbeInCalibration = True
                Dim ctp As DeckCalibration = New DeckCalibration
                ' The opposite of calibration: the probe must be removed before points can be
                ' tested. Init_R raises the piercer before each prompt. checkingProbeInCalibration
                ' must be cleared on every way out of this loop.
                Do
                    If IsNothing(ctp) Then ctp = New DeckCalibration
                    If daltaRaSampler.Instance.ProbeInstalled <> daltaRaSampler.ProbeInstall.No Then
                        Dim pnl As pnl_SimplePanel = DeckSpace
                        instruction = "Ensure Calibration Probe is removed to Test the calibration Points"
                        Dim btnReturn As String = "Select 'Cancel' to exit 'Test Calib Points'"
                        FrmDialog.DisplayFixedMsg(Me, pnl.Left, pnl.Top + pnl.Height + SysTools.sn(9), pnl.Width, SysTools.sn(150), instruction, "Cancel|Ok", ContentAlignment.TopCenter, False, btnReturn)
                        FrmDialog.ShowDialog(Me)
                        If Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then
                            ExitTesting()
                            AppGlobals.BumperVars.checkingProbeInCalibration = False

                            Exit Sub
                        End If
                        If Not ctp.Init_R(True, True) Then 'Get the piercer up before the user can remove the probe
                            ExitTesting()
                            AppGlobals.BumperVars.checkingProbeInCalibration = False

                            Exit Sub
                        End If
                    End If
                    ProbeIsFitted = ctp.CheckProbeFitted(, True)
                    ctp.Dispose()
                    ctp = Nothing
                    If Mode.IsDemo Then
                        daltaRaSampler.Instance.ProbeInstalled = daltaRaSampler.ProbeInstall.No
                        Exit Do
                    End If
                Loop While ProbeIsFitted
                AppGlobals.BumperVars.checkingProbeInCalibration = False


                If Not checkCalibPostInstallation(True) Then
                    Exit Sub
                End If

                DrawTestPoints(True)
                but_Test.Text = "End Test Calib Points"
                but_Test.Tag = "EndTest"
                CalibMode = Calib_Mode.Test
                UpdateButtons()
                ' Sends Z to 0 before any test point can be picked.
                MoveCommands.Instance.MultiMove(-1000, -1000, -1000, -1000, 0, Speed.Z, , , , , , , , , , , , , , 0, , 0, "All", daltaRaSampler.FootMoveMode.CentreOfRotate)

            End If
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
            AppGlobals.BumperVars.checkingProbeInCalibration = False
            Messages.DispMsg("Test Calib Points halted due to the following" & System.Environment.NewLine & "Fault: " & ex.Message, "OK", Me)
            Try
                ExitTesting()
            Catch exitEx As Exception
                DebugHelper.WriteDebugError(exitEx)
            End Try

        End Try
        but_Calibrate.Enabled = False
    End Sub

    ''' <summary>
    ''' No interval is set in the designer, so the timer ticks at the Windows Forms default of 100
    ''' ms. The Hours field drops whole days.
    ''' </summary>
    Private Sub RunTimer_Tick(sender As Object, e As System.EventArgs) Handles runTimer.Tick
        endTime = Now()
        Dim span As TimeSpan = endTime.Subtract(startTime)
        pnlTime.AuxText = String.Format("{0:00}:{1:00}:{2:00}", span.Hours, span.Minutes, span.Seconds)
    End Sub

    ''' <summary>
    ''' The router holds a delegate to this form, so the handler is removed before the form goes
    ''' away.
    ''' </summary>
    Public Sub Deck_Calibrate_New_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        GlobalForms.cd.Dispose()
        GlobalForms.cd = Nothing
    End Sub
    Private Sub Deck_Calibrate_New_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        SysTools.SetPos(Me)
        MyBase.Show()
        Transition.fade_in(DirectCast(Me, Form), 3)
        Me.BringToFront()
        ' Header buttons stay disabled for the whole guided setup. The Finally re-enables them
        ' even when ShowMessages throws, and that exception is logged and shown.
        Try
            Header_New.HeaderButtons_Enabled(False, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
            ShowMessages()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
            Messages.DispMsg("Could not complete loading the calibration screen" & System.Environment.NewLine & ex.Message, "OK", Me)

        Finally
            Header_New.HeaderButtons_Enabled(True, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
            SysTools.WaitDisplay(Me, False)
        End Try
        daltaRa.Sampler.daltaRaSampler.Instance.GetPosition(True)

    End Sub
    ''' <summary>
    ''' Required by the interfaces; this form does nothing for these calls.
    ''' </summary>
    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As System.EventArgs) Implements iFormDisplay_New.PageMenu_Click_New
    End Sub
    Public Sub RefreshButtons(Optional state As EnumRunState = EnumRunState.Initializing)
    End Sub
    Public Sub Show_Connect(reconnect As Boolean) Implements iShowConnect.Show_Connect
    End Sub
    Public Sub Show_ConnectMsg(msg As String, Optional TimerTime As Integer = 5000) Implements iShowConnect.Show_ConnectMsg
    End Sub
    Public Sub Show_Locked(status As Boolean) Implements iShowConnect.Show_Locked
    End Sub
End Class
