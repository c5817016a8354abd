Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Common.Geometry
Imports daltaRa.Common.WF
Imports daltaRa.Common.SamplerData
Imports daltaRa.DBMigration.Publish_Workflows
Imports daltaRa.Sampler

#Region " Partial Class Forms "
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Workflow_Run_2
    Inherits System.Windows.Forms.Form
    Implements iDS
    Implements Interfaces_VB.iFormDisplay_New
    Implements iShowConnect

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base form is disposed even if disposing the components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.LEDFlashTimer = New System.Windows.Forms.Timer(Me.components)
        Me.RunTime = New System.Windows.Forms.Timer(Me.components)
        Me.PowerTimer = New System.Windows.Forms.Timer(Me.components)
        Me.MsgTimer = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'LEDFlashTimer
        '
        '
        'RunTime
        '
        '
        'PowerTimer
        '
        '
        'MsgTimer
        '
        '
        'Workflow_Run_2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 20.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1114, 475)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Workflow_Run_2"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' These four timers belong to components, so Dispose above disposes them with the form.
    ''' </summary>
    Friend WithEvents LEDFlashTimer As System.Windows.Forms.Timer
    Friend WithEvents RunTime As System.Windows.Forms.Timer
    Friend WithEvents PowerTimer As System.Windows.Forms.Timer
    Friend WithEvents MsgTimer As System.Windows.Forms.Timer

    Dim m_DeckScaling As Single = 0.0F

    ''' <summary>
    ''' Strings go through Val, which reads only the leading numeric part, so "abc" gives 0. The
    ''' value is rounded to an integer before scaling, so any fraction is lost first. With
    ''' RunDeckScaling 1.5, ds("12.6") gives CInt(13 * 1.5) = CInt(19.5) = 20, because CInt
    ''' rounds halves to the even number. While RunDeckScaling is still zero, every result is
    ''' zero.
    ''' </summary>
    Public Function ds(ByVal value As Object) As Integer Implements iDS.ds
        If TypeOf value Is String Then value = Val(value)
        ' CInt throws on a non-numeric object, or on a scaled result outside the Int32 range.
        Return CInt(CInt(value) * RunDeckScaling)
    End Function

    ''' <summary>
    ''' Builds the status panel, the seven position rows and the speed line. Each element sits
    ''' below the previous one. Status is followed by a double gap, the rows are separated by
    ''' one gap, and the speed line by a fixed 2 pixels.
    ''' </summary>
    Private Sub DrawDataDisp_Vertical(ByVal pnlOwner As Form)
        Dim gap As Integer = SysTools.sn(3)
        ' With gap 3 and rowHeight 30, the status row is 36 high at top 3. The x row starts at
        ' 45, each further row adds 33, and the plunger row starts at 243. The speed line is
        ' CInt(16.5) = 16 high at 275, so the panel ends up 294 high.
        Dim rowHeight As Integer = SysTools.sn(30)
        Dim showPos As Boolean = True

        pnlData = New pnl_SimplePanel
        With pnlData
            .Parent = pnlOwner
            .Width = SysTools.sn(100)
            .Left = Skin_1.Skin.Background.FramePos_left + SysTools.sn(5)
            .Top = CInt(SystemSettings.frmPageHeight * 0.525F)
            .Visible = True
            .BringToFront()
        End With

        SysStatus = New pnl_SimplePanel
        With SysStatus
            .Parent = pnlData
            Skin_1.Set_DataPanel_V_New(SysStatus, Nothing, Nothing, Nothing)
            .Text = "Status"
            .Height = CInt(rowHeight * 1.2)
            .Left = 0
            .HL_LineWidth = 0
            .Width = pnlData.Width - .Left * 2
            .Top = gap
            .Visible = True
            .AuxFont = eFont.Font("Arial Narrow", SysTools.sn(7), FontStyle.Regular)
        End With

        ' Pos holds eight slots, 0 to 7. This method fills only 0 to 6.
        Pos(0) = New pnl_SimplePanel
        With Pos(0)
            .Parent = pnlData
            Skin_1.Set_DataPanel_V_New(Pos(0), Nothing, Nothing, Nothing)
            .Text = "x pos"
            .Tag = "X"
            .Height = rowHeight
            .Left = 0
            .Width = pnlData.Width - .Left * 2
            .Top = SysStatus.Top + SysStatus.Height + gap * 2
            .Visible = showPos
            AddHandler .AuxTextChanged, AddressOf RecordPos
        End With

        Pos(1) = New pnl_SimplePanel
        With Pos(1)
            .Parent = pnlData
            Skin_1.Set_DataPanel_V_New(Pos(1), Nothing, Nothing, Nothing)
            .Text = "y pos"
            .Tag = "Y"
            .Height = rowHeight
            .Left = 0
            .Width = pnlData.Width - .Left * 2
            .Top = Pos(0).Top + Pos(0).Height + gap
            .Visible = showPos
            AddHandler .AuxTextChanged, AddressOf RecordPos
        End With

        Pos(2) = New pnl_SimplePanel
        With Pos(2)
            .Parent = pnlData
            Skin_1.Set_DataPanel_V_New(Pos(2), Nothing, Nothing, Nothing)
            .Text = "z pos"
            .Tag = "Z"
            .Height = rowHeight
            .Left = 0
            .Width = pnlData.Width - .Left * 2
            .Top = Pos(1).Top + Pos(1).Height + gap
            .Visible = showPos
            AddHandler .AuxTextChanged, AddressOf RecordPos
        End With

        Pos(3) = New pnl_SimplePanel
        With Pos(3)
            .Parent = pnlData
            Skin_1.Set_DataPanel_V_New(Pos(3), Nothing, Nothing, Nothing)
            .Text = "foot pos"
            .Tag = "F"
            .Height = rowHeight
            .Left = 0
            .Width = pnlData.Width - .Left * 2
            .Top = Pos(2).Top + Pos(2).Height + gap
            .Visible = showPos
            AddHandler .AuxTextChanged, AddressOf RecordPos
        End With

        Pos(4) = New pnl_SimplePanel
        With Pos(4)
            .Parent = pnlData
            Skin_1.Set_DataPanel_V_New(Pos(4), Nothing, Nothing, Nothing)
            .Text = "piercer pos"
            .Tag = "PF"
            .Height = rowHeight
            .Left = 0
            .Width = pnlData.Width - .Left * 2
            .Top = Pos(3).Top + Pos(3).Height + gap
            .Visible = showPos
            AddHandler .AuxTextChanged, AddressOf RecordPos
        End With

        Pos(5) = New pnl_SimplePanel
        With Pos(5)
            .Parent = pnlData
            Skin_1.Set_DataPanel_V_New(Pos(5), Nothing, Nothing, Nothing)
            .Text = "foot rotation"
            .Tag = "R"
            .Height = rowHeight
            .Left = 0
            .Width = pnlData.Width - .Left * 2
            .Top = Pos(4).Top + Pos(4).Height + gap
            .Visible = showPos
            AddHandler .AuxTextChanged, AddressOf RecordPos
        End With

        Pos(6) = New pnl_SimplePanel
        With Pos(6)
            .Parent = pnlData
            Skin_1.Set_DataPanel_V_New(Pos(6), Nothing, Nothing, Nothing)
            .Text = "plunger pos"
            .Tag = "P"
            .Height = rowHeight
            .Left = 0
            .Width = pnlData.Width - .Left * 2
            .Top = Pos(5).Top + Pos(5).Height + gap
            .Visible = showPos
            ' Only the plunger row is unlocked and also handles button clicks.
            .Locked = False
            AddHandler .AuxTextChanged, AddressOf RecordPos
            AddHandler .ButCLick, AddressOf RefreshPos
        End With

        Speeds = New but_ListButton
        With Speeds
            .Parent = pnlData
            Skin_1.Set_ListButton_New(Speeds, but_ListButton.eStyle.Task)
            .Corners.All = 0
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Vars
            .HLStyle = but_ListButton.eHLStyle.None
            .BorderShow = False
            .BorderWidth = 0
            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .Height = CInt(rowHeight * 0.55)
            .Left = 0
            .Width = pnlData.Width - .Left * 2
            .Top = Pos(6).Top + Pos(6).Height + 2
            .Visible = showPos
            .Text = ""
            .Font = eFont.Font("Arial Narrow", SysTools.sn(7), FontStyle.Bold)
            .ForeColor = Color.Black
            .TextAlign = ContentAlignment.MiddleRight
            .TextMargin = New Padding(0)
            .AuxText = ""
            .AuxFont = eFont.Font("Arial Narrow", SysTools.sn(7), FontStyle.Bold)
            .AuxForeColor = Color.Black
            .AuxSpacePercent = 50
            .AuxTextMargin = New Padding(0)
            .AuxTextAlign = ContentAlignment.MiddleRight
            .TextSmoothingMode = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        End With

        ' Must stay after every child is placed, since it is taken from the lowest one.
        pnlData.Height = Speeds.Top + Speeds.Height + gap
    End Sub

    ''' <summary>
    ''' A ToolPos of -1 only clears the carriage image and leaves every top-view tool colour
    ''' unchanged. Any exception, such as an index outside TopViewTools, is swallowed.
    ''' </summary>
    Public Sub DisEngageTool(ByVal ToolPos As Integer)
        Try
            pnlActiveTool.BackgroundImage = Nothing
            pnlActiveTool.Visible = False
            If Not ToolPos = -1 Then
                If Not IsNothing(GlobalForms.wrb.TopViewTools(ToolPos)) Then GlobalForms.wrb.TopViewTools(ToolPos).ColorFillSolid = Color.White
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shrinks the drive panel back so it ends at the bottom of the active tool. Any exception
    ''' is swallowed.
    ''' </summary>
    Public Sub DisEngageSubTool()
        Try
            pnlActiveSubTool.BackgroundImage = Nothing
            pnlActiveSubTool.Visible = False
            pnlActiveSubTool.Height = 0
            pnlpDrive.Height = pnlActiveTool.Top + pnlActiveTool.Height
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DoRunStateChanged()
        RefreshStatus()
    End Sub

    ''' <summary>
    ''' Does nothing while Common.App.Mode is non-empty. Otherwise it blocks the caller until
    ''' the operator closes the modal dialog.
    ''' </summary>
    Public Sub ShowPrompt(ByVal prompt As String, ByVal beepinterval As Integer)
        If Common.App.Mode.Length > 0 Then Return
        Try
            ' Raised before the dialog opens, so the run sees the pause for the whole time the
            ' prompt is up.
            Common.AppGlobals.pauseWorkflowAndWaitForUserResponse = True
            My.Forms.FrmDialog.DisplayMessage(prompt, "Continue", Me, "", -1, beepinterval, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
            My.Forms.FrmDialog.ShowDialog(Me)
        Finally
            ' Cleared in Finally, so a failing dialog cannot leave the run paused.
            Common.AppGlobals.pauseWorkflowAndWaitForUserResponse = False
        End Try
    End Sub

    ''' <summary>
    ''' Packs the separate coordinates into a Point and a Size, then defers to the overload
    ''' below.
    ''' </summary>
    Public Sub ShowMsg(ByVal Msg As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, Optional ByVal flashrate As Integer = 0)
        Dim msgPos As New Point
        Dim msgSize As New Size
        msgPos.X = x
        msgPos.Y = y
        msgSize.Width = width
        msgSize.Height = height
        ShowMsg(Msg, msgPos, msgSize, flashrate)
    End Sub

    ''' <summary>
    ''' An empty message hides the button and drops it. The next non-empty message builds a
    ''' fresh one. Position and size are applied on every call, not only on creation.
    ''' </summary>
    Public Sub ShowMsg(ByVal Msg As String, ByVal pos As Point, ByVal size As Size, Optional ByVal flashrate_msec As Integer = 0)
        Select Case Msg
            Case ""
                If MsgDisplay IsNot Nothing Then
                    MsgDisplay.Visible = False
                    MsgDisplay.Dispose()
                    MsgDisplay = Nothing
                End If
                Exit Sub
        End Select

        ' Styling is applied only when the button is created. Later calls change only
        ' placement, flashing and text.
        If MsgDisplay Is Nothing Then
            MsgDisplay = New but_Button
            With MsgDisplay
                .Parent = Me
                Button_Settings.Set_SimplePanel(MsgDisplay)
                .ForeColor = Color.Gold
                .HLStyle = but_Button.eHLStyle.Flash
                .BorderShow = True
                .BorderWidth = SysTools.sn(1)
                .BorderShadeType = System.Drawing.Drawing2D.LinearGradientMode.Vertical
                .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Yellow, Color.Orange}, New Single() {0, 1})
                .Corners.All = 20
                .FillType = but_Button.eFillType.Solid
                .ColorFillSolid = Color.FromArgb(10, 10, 50)
                .HLColorClickSolid = Color.Yellow
                .ForeColor = Color.White
            End With
        End If

        With MsgDisplay
            .Left = pos.X
            .Top = pos.Y
            .Height = size.Height
            .Width = size.Width
            Button_Flash.FlashText(MsgDisplay, flashrate_msec, Color.Gold, Color.White, False)
            .Text = Msg
            .BringToFront()
        End With
    End Sub

    ''' <summary>
    ''' Shows the tool image on the carriage and makes it the active tool. Any exception,
    ''' including the height failure rethrown below, ends in the handler at the bottom. That
    ''' skips the rest of the steps, so ActiveToolIndex keeps its old value.
    ''' </summary>
    Public Sub EngageTool(ByVal Tool As daltaRa.Database.DbTool, Optional ByVal icon As String = "")
        Try
            Dim retries As Short = 0
            Dim lastError As Exception = Nothing
            ' The height is tried at most five times, 5 ms apart. The fifth failure rethrows
            ' the last exception.
            Do
                Try
                    ' The lengths are added before scaling, so rounding happens once on the
                    ' total. With scaling 0.5, lengths summing to 100 and a coupling height of
                    ' 8, the height is 58.
                    pnlActiveTool.Height = CInt(ds(Tool.ToolClass.ToolLength + Tool.ToolClass.NeedleLength) + toolCouplingHeight)
                    Exit Do
                Catch retryEx As Exception
                    lastError = retryEx
                    retries += 1S
                    System.Threading.Thread.Sleep(5)
                End Try
                If retries > 4 Then Throw lastError
            Loop

            ' This must follow the tool height, which it includes. With scaling 0.5 and a tool
            ' height of 58: ds(275) = CInt(137.5) = 138, then 138 + 58 + 20 = 216.
            pnlpDrive.Height = ds(275) + pnlActiveTool.Height + 20
            If icon = String.Empty Then icon = Tool.ToolClass.Icon
            pnlActiveTool.BackgroundImage = Images.GetToolImage(icon)
            pnlActiveTool.Visible = True
            pnlActiveTool.Refresh()
            ' Set last, so a tool counts as active only once its image has been shown.
            Declarations.ActiveToolIndex = Tool.ParkPosition
        Catch ex As Exception
            ' The icon may still be empty here if the failure came before the fallback to the
            ' tool class icon.
            PresentationLayer.Debug.DebugHelper.WriteDebugError(String.Format("Could not find image for {0}", icon))
        End Try
    End Sub

#Region " Partial Class Declarations "
    Private m_RunDeckScaling As Single = 0.0F

    Dim col As System.Drawing.Color = Color.FromArgb(255, 40, 40, 40)
    Dim col2 As System.Drawing.Color = Color.FromArgb(255, 30, 30, 30)

    Dim TimeStopwatch As Stopwatch

    Dim LH_TimeStopwatch As Stopwatch

    Dim Comm_Status As enumStatus = enumStatus.NoComms

    Dim SW As New Stopwatch
    Dim abortRun As Boolean = False

    Private deckindex As TableLayoutPanel

    Private pnlStatus_Width As Integer = SysTools.sn(200)
    Private pnlSystemStatus As pnl_SimplePanel
    Private pnlMotorStatus As pnl_SimplePanel
    Private WarnMsg As pnl_SimplePanel

    Private m_tabletIsBatteryPowered As Boolean = False
    Private remainingSeconds As Long = 0
    Private m_flashColor As Common.SamplerData.LEDColors = Common.SamplerData.LEDColors.Blue

#Region "App Code"

    Private cycles As Integer = 0
    Private BottomPoint As Integer = 0
    Private Counter As Integer

    Private MyOwner As Object

    Private fromEditor As Boolean

    Private ToolHeight_V As Integer = SysTools.sn(44)
    Private ToolWidth_V As Integer = SysTools.sn(220)
    Private TopPoint As Integer = 50

    Private mIndex As Integer = 0
    Private startTime, endTime As Date

    Private nextPos As Integer = 0

    Private startPos, toolSpacing As Single

    Private m_workflowName As String

    Private waitingtimer As Timers.Timer = Nothing

    Private X, Y, Z, F, G, R, P As Single
#End Region

#Region " Global declarations"

    Dim ShowChecklist As Boolean = False

    Public GraphicTopViewRunObj As New List(Of List(Of but_TubeButton))

    Public m_workflowController As [daltaRa].Presentation.Views.WorkflowRunViewController

    Dim MsgDisplay As but_Button

    Dim Header_new As New pnl_SimplePanel
    Dim Logo_new As New pnl_SimplePanel

    Public pnlWait As pnl_SimplePanel

    Public SysStatus As pnl_SimplePanel
    Public Motors As pnl_SimplePanel
    Public Speeds As but_ListButton
    Dim Shifter As pnl_SimplePanel
    ''' <summary>
    ''' VB bounds are upper indexes, so Pos(7) has 8 elements. TopViewRack(22) has 23 and
    ''' VolBox(100) has 101.
    ''' </summary>
    Public Pos(7) As pnl_SimplePanel
    Public YAxis As pnl_SimplePanel
    Public ZAxis As pnl_SimplePanel
    Public ZAxisBracket As pnl_SimplePanel
    Public YAxisBracket As pnl_SimplePanel

    Public butStart As but_SimpleButton
    Public butStop As but_SimpleButton
    Public butEdit As but_SimpleButton
    Public butSettings As but_SimpleButton

    Public logoHolder As pnl_SimplePanel
    Public Deck As pnl_SimplePanel
    Public DeckFrame As pnl_SimplePanel
    Public DeckHolder As pnl_SimplePanel

    Public TopViewRack(22) As pnl_SimplePanel
    Public PosLabel(16) As pnl_SimplePanel
    Public pnlWashStation As pnl_SimplePanel
    Public pnlYZAxis As pnl_SimplePanel

    Public AccArea As pnl_SimplePanel

    Public FrontViewWashStation As pnl_SimplePanel
    Public WashIn As pnl_SimplePanel
    Public WashOut As pnl_SimplePanel


    Public FrontViewRacks(15) As pnl_SimplePanel       'the racks images
    Public FrontRFID_Tags(15) As pnl_SimplePanel
    Public FrontViewShaker(15) As pnl_SimplePanel
    Public FrontViewAccs(7) As pnl_SimplePanel
    Public VacReading As pnl_SimplePanel
    Public ManifoldMode As pnl_SimplePanel

    Public RackTempData As New List(Of pnl_SimplePanel)

    Dim DefaultTempDataFont As Font = New Font("ArialNarrow", SysTools.sn(8), FontStyle.Regular)

    Public Target As RC_Target

    Dim RunDeckScaling As Single

    Public InnerGap As Integer

    Public HLineL As RC_Line
    Public VlineT As RC_Line
    Public HLineR As RC_Line
    Public VlineB As RC_Line


    Dim coverstrip As pnl_SimplePanel

    Public pDrive As pnl_SimplePanel

    Public pnlData As pnl_SimplePanel

    Public ss_AxisInit As ComboBox
    Public ss_RunMode As ComboBox

    Public pnlRunControlFrame As pnl_SimplePanel

    Public pnlTaskHolder As pnl_SimplePanel
    Public pnltaskScrollHolder As pnl_SimplePanel
    Public TaskScroller As pnl_SimplePanel
    Public ButWFTask As but_ListButton() = Nothing

    Public pnlToolHolder As pnl_SimplePanel
    Public pnlToolStatus As pnl_SimplePanel
    Public pnlToolScrollHolder As pnl_SimplePanel
    Public ToolScroller As pnl_SimplePanel
    Public ButWFTool As but_ListButton()
    Public pnlToolRack As pnl_SimplePanel

    Public pnl_ManualMode As pnl_SimplePanel
    Public pnl_ControlMode As pnl_SimplePanel

    Public pnlBatteryPower As pnl_SimplePanel

    Public pnl_STTime_Stopwatch As pnl_SimplePanel
    Public pnl_ElapsedTime As pnl_SimplePanel
    Public pnl_RemainTime As pnl_SimplePanel
    Public pnl_FinishTime As pnl_SimplePanel

    Dim toolList As New List(Of String)
    Dim SubToolClassList As List(Of daltaRa.Database.DbSubToolClass)
    Dim toolCouplingHeight As Single
    Dim Paused As Boolean = True

    'scaling variables
    Public footPos As Integer = 0
    Public pfootPos As Integer = 0

    'tool image holders
    Public pnlpDrive As [daltaRa].Foot
    Public MyMotors As pnl_SimplePanel
    Public pnlActiveTool As pnl_SimplePanel
    Public pnlActiveSubTool As New pnl_SimplePanel

    Public AccCol As Color = Color.Blue
    Public AirCol As Color = Color.FromArgb(255, 50, 50, 50)
    Public Aux1Col As Color = Color.Aquamarine
    Public Aux2Col As Color = Color.Bisque
    Public VolBox(100) As but_SimpleButton

    Public pnlToolBarrel As pnl_SimplePanel
    Public pnlPlunger As Plunger

    Dim m_tabletPowerWarning As Boolean = False

    Dim mcolor_1 As Color
    Dim mcolor_2 As Color

    Dim textOwner As Object = Nothing
    Dim mFlashAuxText As Boolean = True

    Public pnlStatusDetails As pnl_SimplePanel

    Public MyOp As pnl_SimplePanel
    Public pnlLocked As pnl_SimplePanel

    Public pnlIdle As but_TubeButton
    Public pnlBumper As but_TubeButton
    Public pnlTubeDetect As but_TubeButton

    Public pnlXCHANGE As pnl_SimplePanel
    Public pnlMax As pnl_SimplePanel
    Public pnlMid As pnl_SimplePanel
    Public pnlTimer As pnl_SimplePanel
    Public pnlRemTime As pnl_SimplePanel

    Public pnlCycles As pnl_SimplePanel
    Public MyStatus As pnl_SimplePanel
    Public FootLength As Integer

    Public Shared ControlPanel_Holder As pnl_SimplePanel

    Public plungerHome As Double     ' used to store the plunger home poistion

    Public XCHANGE_Timer As Timer

    ''' <summary>
    ''' Not added to components, so Dispose above does not dispose it. The same holds for the
    ''' pump timers below.
    ''' </summary>
    Public StatusTimer As New Timer

    ' Run mode controls
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
    Public but_SimMode As New but_SimpleButton
    Public WashPump_Timer As New Timer
    Public DrainPump_Timer As New Timer

    Dim exportSampleTableButton As but_SimpleButton = Nothing

#End Region
#End Region

End Class
#End Region
