Imports daltaRa.Data
Imports daltaRa.Common
Imports daltaRa.Presentation
Imports daltaRa.Presentation.Views
Imports daltaRa.Workflow
Imports daltaRa.Tasks.Common
Imports daltaRa.Sampler
Imports daltaRa.Presentation.DataModels
Imports daltaRa.Presentation.Controllers
Imports daltaRa.Tasks
Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.PresentationLayer.Models

''' <summary>
''' Shows the run summary of EditWorkFlow in a read-only rich-text box. The box scrolls by being
''' moved inside a panel, and the screen offers zoom, accept and PDF export. All notes come from
''' m_viewController.Messages.
''' </summary>
Public Class Description
    Implements Interfaces_VB.iFormDisplay_New

#Region " Windows Form Designer generated code "
    '--------------------------------------------------------------------------------
    ' Windows form designer setup / management
    '--------------------------------------------------------------------------------
    Public but_Menu(9) As but_SimpleButton
    Private MyOwner As Form
    Dim m_viewController As WorkflowRunViewController = New WorkflowRunViewController(SysData.DataContext)
    Dim MenuArray(8) As String
    Dim pnl_Menu As pnl_SimplePanel
    '--------------------------------------------------------------------------------
    ' Class declarations
    '--------------------------------------------------------------------------------
    Private Desc_type As DescriptionType
    Private Butdata() As But_Data
    Private Group_Index As Integer
    Private Task_Index As Integer
    Private TopLine As Integer
    Private ThisTaskData As String
    Private _Desc As String
    Private _Summary As String = ""
    Private _WFName As String
    Dim mLines() As RC_Line
    ''' <summary>
    ''' A value of -1 means no lines; otherwise it is the last used index in mLines.
    ''' </summary>
    Dim NoOfLines As Integer = -1
    '--------------------------------------------------------------------------------
    ' Window panel declarations
    '--------------------------------------------------------------------------------
    Private DialogHolder As pnl_SimplePanel
    Private DialogScroller As pnl_SimplePanel
    Private ArrowHolder As pnl_SimplePanel
    Private UpArrow As but_IndentedRound
    Private dwnArrow As but_IndentedRound
    Private mRtfDialog As RTFForm
    Private mRtfPrint As RTFForm
    Private pnlBut_Zoom As pnl_SimplePanel
    Private but_func(2) As String
    Private ButFunc(1) As but_SimpleButton
    Private but_Zoom(2) As String
    Private ButZoom(2) As but_SimpleButton
    ''' <summary>
    ''' A setting of 1 is 100%.
    ''' </summary>
    Private ZoomSetting As Single = 1
    '--------------------------------------------------------------------------------
    ' Page header declarations
    '--------------------------------------------------------------------------------
    Dim pnl_Header As New pnl_SimplePanel
    Dim Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

#End Region

    Private Enum eMenuButs As Integer
        Accept = 0
        PDF = 1
        Export = 2
        Print = 3
    End Enum

#Region "Form Events"


    ''' <summary>
    ''' Makes this form the app-wide active form each time it is activated.
    ''' </summary>
    Private Sub Description_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        daltaRa.Common.AppGlobals.ActiveForm = Me
    End Sub

    ''' <summary>
    ''' The check and the reset to Nothing keep the controller from being disposed twice.
    ''' </summary>
    Private Sub Description_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        If Not IsNothing(m_viewController) Then
            m_viewController.Dispose()
            m_viewController = Nothing
        End If

        MyBase.Finalize()
    End Sub

    Private Sub Description_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub

    Private Sub Description_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SysTools.SetPos(Me)
        Me.Show()
        Call Transition.fade_in(Me, 3)
    End Sub
#End Region

#Region "LoadForm Method"

    ''' <summary>
    ''' The other overload never clears _WFName, so a name from an earlier call stays.
    ''' </summary>
    Public Sub LoadForm(sender As Form, D_Type As DescriptionType, workflowname As String, Optional GrpIndex As Integer = -1, Optional TskIndex As Integer = -1)
        _WFName = workflowname
        LoadForm(sender, D_Type, GrpIndex, TskIndex)
    End Sub

    ''' <summary>
    ''' LoadDescription must run first, since it fills the controller's Workflow and Messages that
    ''' FormatDescription reads. Header, menu and panels follow, then the text. Any exception is
    ''' logged and the rest of the setup is skipped.
    ''' </summary>
    Public Sub LoadForm(sender As Form, D_type As DescriptionType, Optional GrpIndex As Integer = -1, Optional TskIndex As Integer = -1)
        Try
            ' Load the workflow description so we can ge access to active workflow message events.
            LoadDescription()

            'This reduces flicker while painting.
            SetStyle(ControlStyles.DoubleBuffer, True)
            SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.UserPaint, True)
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)

            Desc_type = D_type
            Group_Index = GrpIndex
            Task_Index = TskIndex
            MyOwner = sender
            ' The form stays hidden and fully transparent while it is built; Description_Load then
            ' fades it in.
            Me.Visible = False
            Me.Opacity = 0
            Me.SendToBack()

            '--------------------------------------------------------------------------------
            ' Set up the display of the form
            '--------------------------------------------------------------------------------
            Call Header_New.SetSize_New(Me, False, True, True, True)

            Me.Visible = False
            DrawHeader_New()

            DisplayPageMenu()
            SetHeaderText("Workflow Summary")
            ' A null or empty name, or one starting with this prefix, shows the plain title.
            If String.IsNullOrEmpty(_WFName) OrElse _WFName.StartsWith("RECOVERY-80164A98788C") Then
                SetHeaderText("Workflow Summary")
            Else
                ' This gives e.g. "Workflow Summary//Run1 ", with a trailing space.
                SetHeaderText(String.Format("Workflow Summary//{0} ", _WFName))
            End If
            '--------------------------------------------------------------------------------
            ' Fetch the data from the message file.
            '--------------------------------------------------------------------------------
            Call CreateDescData(DescriptionType.Workflow, GrpIndex, TskIndex)
            '--------------------------------------------------------------------------------
            Call DisplayDescription()
            Call FormatDescription(D_type, GrpIndex, TskIndex)

            ' Visible is set again because FormatDescription leaves the box hidden if it fails.
            mRtfDialog.Visible = True
            mRtfDialog.ReadOnly = True

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub
#End Region

    Private Sub DisplayPageMenu()
        '--------------------------------------------------------------------------------
        ' Display the Page Menu Display the buttons
        '--------------------------------------------------------------------------------
        MenuArray(0) = CStr(eMenuButs.Accept) & ",Accept Changes,,Blue," & CStr(15)
        MenuArray(1) = CStr(eMenuButs.PDF) & ",Export PDF,,Blue," & CStr(0)

        ' PageMenu_Click_New dispatches on "Accept Changes" and "Export PDF", the same text as
        ' these captions.
        Call Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
        but_Menu(eMenuButs.PDF).Enabled = True
    End Sub

    Private Sub DrawHeader_New()
        Header_New.DrawPageHeader_New_3(Me, pnl_Header, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
    End Sub
    Private Sub SetHeaderText(text As String)
        Call Header_New.HeaderText(pnl_Header, text)
    End Sub

    Private Sub DisplayDescription()
        '--------------------------------------------------------------------------------
        ' Create the description display panels
        '--------------------------------------------------------------------------------
        If IsNothing(mRtfDialog) Then

            DialogHolder = New pnl_SimplePanel
            With DialogHolder
                .Parent = Me
                Skin_1.Set_Dialog_New(DialogHolder)

                .Left = PageLeft + sn(40)
                .Width = frmPageWidth - .Left - sn(60)
                .Top = PageTop + sn(15)
                .Height = frmPageHeight - .Top - sn(20)

                .ColorFillSolid = Color.FromArgb(20, 20, 50)
                .Corners.All = sn(15)
                .Corners.UpperRight = False
                .BorderShow = True
                .BorderWidth = 1
            End With

            DialogScroller = New pnl_SimplePanel
            With DialogScroller
                .Parent = DialogHolder
                Skin_1.Set_SimplePanel_New(DialogScroller)
                .BorderShow = False
                .ColorFillSolid = Color.FromArgb(20, 20, 50)
                .Corners.All = 0
                .Top = sn(5)
                .Left = sn(5)
                ' The scroller is inset by sn(5) on every side, so its width is the holder width
                ' minus twice the left offset.
                .Width = DialogHolder.Width - (.Left * 2)
                .Height = DialogHolder.Height - (.Top * 2)
            End With

            mRtfDialog = New RTFForm
            With mRtfDialog
                .Parent = DialogScroller
                .BorderStyle = BorderStyle.None
                .Dock = DockStyle.None
                .BackColor = Color.FromArgb(20, 20, 50)

                .Top = sn(1)
                .Left = sn(1)
                .Width = DialogScroller.Width - (.Left * 2)
                ' The box starts at zero height, and Dialog_ContentsResized grows it to fit the
                ' content. Scrollbars are off because scrolling is done by moving Top inside
                ' DialogScroller with the arrow buttons.
                .Height = 0
                .Multiline = True
                .ScrollBars = RichTextBoxScrollBars.None
                .ReadOnly = True
                .SelectionProtected = True

                AddHandler .ScrollValue, AddressOf Changescroll
                AddHandler .LinkClicked, AddressOf LinkClicked
                AddHandler .ContentsResized, AddressOf Dialog_ContentsResized
            End With
        End If

        '--------------------------------------------------------------------------------
        ' Create the description ArrowHolder panels
        '--------------------------------------------------------------------------------
        ArrowHolder = New pnl_SimplePanel
        With ArrowHolder
            .Parent = Me
            Skin_1.Set_SimplePanel_New(ArrowHolder)
            .BorderShow = False
            ' The holder sits directly right of DialogHolder and reaches the frame's right edge
            ' less sn(5).
            .Left = DialogHolder.Left + DialogHolder.Width
            .Width = Skin_1.Skin.Background.FramePos_right - .Left - sn(5)
            .Top = DialogHolder.Top
            .Height = DialogHolder.Height
            .ColorFillSolid = Color.Transparent
            .Enabled = True
        End With

        '--------------------------------------------------------------------------------
        ' Create the Up and Down ArrowButtons
        '--------------------------------------------------------------------------------
        ' Up Arrow
        UpArrow = New but_IndentedRound
        With UpArrow
            .Parent = ArrowHolder
            Skin_1.Set_ArrowButton_New(Me.UpArrow, ButtonDirection.Up)
            .Height = sn(40)
            .Width = sn(40)
            .CanLock = False
            .Left = sn(5)
            ' Up sits above the centre and Down below it, with a gap of sn(40) between them.
            .Top = (ArrowHolder.Height / 2) - sn(20) - .Height
            .Enabled = False
            .AuthTask = EnumPermission.No_check
            AddHandler .ButCLick, AddressOf UpArrow_Click
        End With

        ' Down Arrow
        dwnArrow = New but_IndentedRound
        With dwnArrow
            .Parent = ArrowHolder
            Skin_1.Set_ArrowButton_New(dwnArrow, ButtonDirection.Down)
            .CanLock = False
            .Height = sn(40)
            .Width = sn(40)
            .Left = sn(5)
            .Top = (ArrowHolder.Height / 2) + sn(20)
            .Enabled = False
            .AuthTask = EnumPermission.No_check
            AddHandler .ButCLick, AddressOf DwnArrow_Click
        End With
        '--------------------------------------------------------------------------------
        ' Create the Zoom buttons
        '--------------------------------------------------------------------------------
        If IsNothing(pnlBut_Zoom) Then
            pnlBut_Zoom = New pnl_SimplePanel
            With pnlBut_Zoom
                .Parent = ArrowHolder
                Skin_1.Set_SimplePanel_New(pnlBut_Zoom)
                .ColorFillSolid = Color.Transparent
                .BorderShow = False
                .TextMargin = New Padding(0)
                .TextAlign = ContentAlignment.TopCenter
                .Height = sn(150)
                .Width = sn(36)
                .Font = eFont.Font("Arial Narrow", FontSize_ToFit(pnlBut_Zoom, pnlBut_Zoom.TextMargin, "Zoom", 4, 30, -1, -1), FontStyle.Regular)
                .Top = Not CBool(0 + .Left)
                .Text = "Zoom"
                .Enabled = True
            End With
            ' Create buttons
            ' Functions
            but_Zoom(0) = "33,1,+,N"
            ' ButZoom_click matches the texts "+", "1:1" and "_" used in these strings, so keep
            ' both in step.
            but_Zoom(1) = "34,0,1:1,N"
            but_Zoom(2) = "33,0,_,N"

            FunctionButtons.CreateVerticalFunctionStrip_New(pnlBut_Zoom, but_Zoom, ButZoom, MeasureType.Percentage, 0, 2, 0, 0, 0, 0)

            With ButZoom(0)
                .Font = eFont.Font("Arial", sn(20), FontStyle.Regular)
                .TextAlign = ContentAlignment.BottomCenter
                .Corners.UpperLeft = False
                .Corners.LowerLeft = False
                .TextMargin = New Padding(0, sn(5), 0, 0)
            End With

            With ButZoom(1)
                .Font = eFont.Font("Arial", sn(12), FontStyle.Regular)
                .TextAlign = ContentAlignment.TopCenter
                .TextMargin = New Padding(0, sn(10), 0, 0)
            End With

            With ButZoom(2)
                .Font = eFont.Font("Arial", sn(20), FontStyle.Regular)
                .TextAlign = ContentAlignment.TopCenter
                .Corners.UpperLeft = False
                .Corners.LowerLeft = False
                .TextMargin = New Padding(0, 0, 0, sn(10))
            End With
            For ctr As Integer = 0 To 2
                With ButZoom(ctr)
                    ' Tags 1 to 3 follow the order of the strip.
                    .Tag = ctr + 1
                    .AuthTask = EnumPermission.No_check
                    .Style = but_SimpleButton.eStyle.Task
                    .ScrollPause = 200
                    .ScrollAccelRate = 20
                    .ForeColor = Color.White
                    .BorderWidth = sn(1)
                    .BorderShow = True
                    .FillType = but_SimpleButton.eFillType.Solid
                    .ColorFillSolid = Color.FromArgb(20, 20, 50)
                    .DisabledTextCol = Skin_1.Skin.DarkestGray
                    .DisBorderFillBlend = Skin_1.Skin.Panels.PanelBorderBlendLight
                    .BorderFillBlend = Skin_1.Skin.Panels.PanelBorderBlendLight
                    .AuthTask = EnumPermission.No_check
                    AddHandler .ButCLick, AddressOf ButZoom_click
                End With
            Next
        End If
        SetZoombuts()
        SetArrows()
    End Sub


    ''' <summary>
    ''' Builds the RTF prologue. \cfN picks entry N of the colour table, counting from 1 after the
    ''' leading ";". Table 2 is for the dark on-screen view: 1 yellow, 2 white, 3 and 5 greys, 4
    ''' cyan, 7 black. Table 3 is for export: 1 black, 2 blue, 3 dark grey. Any other value returns
    ''' "".
    ''' </summary>
    Private Function RTFHeader(which As Integer) As String
        Dim str As String = ""
        If which = 1 Then
            str += "{\rtf1\ansi\ansicpg1252\deff0\deflang1033\deflangfe1033{\fonttbl{\f0\fswiss\fprq2\fcharset0 Arial;}{\f1\fnil\fcharset0 Calibri;}}" & vbCrLf
            str += "{\colortbl ;\red255\green255\blue0;\red255\green255\blue255;\red128\green128\blue128;\red0\green255\blue255;\red150\green170\blue200;\red50\green50\blue50;}" & vbCrLf
            str += "{\*\generator Msftedit 5.41.21.2510;}\viewkind5\uc1{\*\background{\shp{\*\shpinst" & vbCrLf
            str += "{\sp{\sn fillType}{\sv 0}}" & vbCrLf
            str += "{\sp{\sn fillColor}{\sv 0}}" & vbCrLf
            str += "{\sp{\sn fillBackColor}{\sv 0}}" & vbCrLf
            str += "{\sp{\sn fillFocus}{\sv 0}}" & vbCrLf
            str += "{\sp{\sn fillBlip}{\sv {\pict\wmetafile0\picscalex1\picscaley1" & vbCrLf
            str += "}}}}}}"
        ElseIf which = 2 Then
            str += "{\rtf1\ansi\ansicpg1252\deff0\deflang1033\deflangfe1033{\fonttbl{\f0\fswiss\fprq2\fcharset0 Arial;}{\f1\fnil\fcharset0 Calibri;}}" & vbCrLf
            str += "{\colortbl ;"
            str += "\red255\green255\blue0;"
            str += "\red255\green255\blue255;"
            str += "\red170\green170\blue170;"
            str += "\red0\green255\blue255;"
            str += "\red200\green200\blue200;"
            str += "\red50\green50\blue50;"
            str += "\red0\green0\blue0;}" & vbCrLf
            str += "{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1\pard\sa200\sl276\slmult1\cf1\lang9"
        ElseIf which = 3 Then
            str += "{\rtf1\ansi\ansicpg1252\deff0\deflang1033\deflangfe1033{\fonttbl{\f0\fswiss\fprq2\fcharset0 Arial;}{\f1\fnil\fcharset0 Calibri;}}" & vbCrLf
            str += "{\colortbl ;"
            str += "\red0\green0\blue0;"
            str += "\red0\green0\blue200;"
            str += "\red70\green70\blue70;}" & vbCrLf
            str += "{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1\pard\sa200\sl276\slmult1\cf1\lang9"
        End If
        Return str
    End Function

    Private Sub FormatDescription(Optional d_Type As Integer = -1, Optional groupindex As Integer = -1, Optional taskindex As Integer = -1, Optional PrintVersion As Boolean = False)

        If PrintVersion Then
            CreatePrintVersion(Desc_type, groupindex, taskindex)
            Exit Sub
        End If
        ' SettingUp stays True and the box stays hidden until the end of the Try. An exception
        ' leaves both that way.
        mRtfDialog.SettingUp = True
        mRtfDialog.Visible = False
        mRtfDialog.Rtf = ""
        Try

            ' A value of -1 means use the one stored by LoadForm.
            If d_Type = -1 Then d_Type = Desc_type
            If groupindex = -1 Then groupindex = Group_Index
            If taskindex = -1 Then taskindex = Task_Index
            Dim taskCount As Integer = 0
            Dim oldsummary As String
            Dim thisTask As wfTaskGroup
            Dim tasktype As EnumTaskType
            Dim groupind As Integer
            Dim Grpind_max As Integer
            Dim prev_BasicProtocolGroupNo As Integer = -1
            Dim prev_BasicProtocolTaskNo As Integer = -1
            Dim TempArr() As String
            Dim stype As String = ""
            Dim ThisTaskData As wfTaskBase = New wfTaskBase
            oldsummary = ""
            Dim workflow As wfWorkflow = m_viewController.Workflow

            '  Get the Groups and tasks numbers required for the description
            If d_Type = DescriptionType.Process Then
                groupind = groupindex
                Grpind_max = groupind
            Else
                If d_Type = DescriptionType.Workflow Then
                    groupind = 0
                    Grpind_max = TaskGroup_Max
                End If
            End If
            _Summary = ""
            _Desc = ""


            Dim summarymsgs As List(Of wfMessageEventArgs) =
         m_viewController.Messages.FindAll(Function(p) p.MessageID = EnumMessageID.DescriptionNote And p.GroupNo = -1)
            If Not IsNothing(summarymsgs) AndAlso summarymsgs.Count > 0 Then
                ' \fs is in half-points, so fs24 gives 12 pt text. The same rule applies to every
                ' \fs below.
                _Desc += "\par\pard\cf1\ul\i0\f0\fs" & sn(24).ToString & " Pre-Run:\ul0"
                For ctr = 0 To summarymsgs.Count - 1
                    Dim pMsgData As wfMessageEventArgs = summarymsgs.Item(ctr)
                    Dim Msg = RichTextBoxEx.EscapeRtf(pMsgData.Message.Trim)

                    ' A note starting with "+" continues the previous line. Here the "+" itself
                    ' stays in the text.
                    If Msg.StartsWith("+") Then
                        _Desc += " " & Msg
                    Else

                        ' "/INFO/" is six characters, so Mid(Msg, 7) keeps the rest; "/INFO/check
                        ' seals" gives "check seals". Matching ignores case. \li360 indents by 360
                        ' twips, a quarter inch.
                        If Msg.ToUpper.StartsWith("/INFO/") Then
                            Dim Str As String = Mid(Msg, 7)
                            ' Info is always buried data in the summary so it doesn't interfer with the lines
                            _Desc += "\par\pard\f0\li360\cf3\i\b0\fs" & sn(15).ToString & " " & Str & " \li0\i0\fs" & sn(24).ToString & "\pard"
                        Else
                            _Desc += "\par\pard\f0\li360\cf2\i0\b0 " & Msg & " \li0"
                        End If
                    End If
                Next

                ' ":-" acts as a marker rather than visible text. It is written in colour 7, which
                ' is black in RTFHeader(2), on the dark background, and DrawLines draws a white
                ' rule at each one.
                _Desc += "\par\cf7 :-"
            End If
            ' Go through each Task Group, one at a time
            For groupind = 0 To workflow.TaskGroups.Count - 1

                thisTask = workflow.TaskGroups.Item(groupind)
                ' Store ths group task type
                tasktype = thisTask.TaskType
                For tasklistindex = 0 To thisTask.Tasks.Count - 1   ' count the number of tasks in this group
                    '       Get the details of the task
                    Dim ln = thisTask.Tasks.Item(tasklistindex)
                    ' EditWorkFlow is indexed with the same group and task positions as workflow,
                    ' so both must share that layout. After the loops ThisTaskData holds the last
                    ' task, which is copied into ActiveTaskdata below.
                    ThisTaskData.ShallowClone(EditWorkFlow.TaskGroups.Item(groupind).Tasks.Item(tasklistindex))
                    ' Every group after the first starts with a ":-" rule, so each group boundary
                    ' gets a drawn line.
                    If groupind <> 0 And tasklistindex = 0 Then
                        _Desc += "\par\cf7 :-"
                    End If
                    ' In a group with more than one task, each task is labelled with the group
                    ' number plus the letter from GetSequentialTaskLetter. A single-task group
                    ' shows the number only.
                    If thisTask.Tasks.Count - 1 > 0 Then
                        _Desc += "\par\pard\cf1\ul\i0\f0\fs" & sn(24).ToString & " " & (groupind + 1).ToString & Helpers.GetSequentialTaskLetter(tasklistindex) & "  " & ln.Name & "\ul0\par"
                    Else
                        _Desc += "\par\pard\cf1\ul\i0\f0\fs" & sn(24).ToString & " " & (groupind + 1).ToString & "  " & ln.Name & "\ul0\par"
                    End If

                    TempArr = Nothing
                    prev_BasicProtocolGroupNo = -1
                    prev_BasicProtocolTaskNo = -1

                    '  Get all the Execution Notes and insert them into the summary.
                    Dim eNotemsgs As List(Of wfMessageEventArgs) _
                        = m_viewController.Messages.FindAll(Function(p) p.MessageID = EnumMessageID.ExecutionNote And p.GroupNo = ln.GroupNo And p.TaskNo = ln.TaskNo)
                    If Not IsNothing(eNotemsgs) AndAlso eNotemsgs.Count > 0 Then
                        For Each eNote In eNotemsgs
                            Dim msg = eNote.Message.Trim()
                            msg = Editor.InsertVariableData(msg, groupind, tasklistindex)
                            ' The Summary heading is written only with the first execution note,
                            ' so it appears only if at least one note exists.
                            If _Summary.Length = 0 Then
                                _Summary += "\pard\cf1\i\f0\fs" & sn(24).ToString & " Summary \i0\par"
                                _Summary += "\pard\cf5\fs" & sn(24).ToString & " " & Trim(msg)
                            Else
                                If msg.StartsWith("+") Then
                                    ' In the summary a "+" note is appended directly, with the "+"
                                    ' removed by Mid(msg, 2) and no space added.
                                    _Summary = _Summary & Mid(msg, 2)
                                Else
                                    ' Notes are separated by a small empty paragraph (fs12 is 6
                                    ' pt).
                                    _Summary += "\pard\fs" & sn(12).ToString & " \par"
                                    _Summary += "\par\pard\cf5\fs" & sn(24).ToString & " " & Trim(msg)
                                End If
                            End If
                        Next
                    End If

                    '  Get the End of Task notes and apend them to the description.
                    Dim tNotemsgs As List(Of wfMessageEventArgs) _
                        = m_viewController.Messages.FindAll(Function(p) p.MessageID = EnumMessageID.DescriptionNote And p.GroupNo = ln.GroupNo And p.TaskNo = ln.TaskNo)
                    If Not IsNothing(tNotemsgs) AndAlso tNotemsgs.Count > 0 Then
                        For Each eTnote In tNotemsgs
                            Dim msg = eTnote.Message.Trim()
                            ' "/ENDTASK/" is nine characters, so Mid(msg, 10) keeps the rest. This
                            ' check runs before InsertVariableData, so end-of-task text is not
                            ' substituted.
                            If msg.ToUpper.StartsWith("/ENDTASK/") Then
                                _Desc += "\par\pard\f0\li0\cf4\i\b " & Trim(Mid(msg, 10)) & "\li0\b0"
                            Else
                                msg = Editor.InsertVariableData(msg, groupind, tasklistindex)
                                If msg.StartsWith("+") Then
                                    _Desc += " " & msg
                                Else
                                    If msg.ToUpper.StartsWith("/INFO/") Then
                                        _Desc += "\par\pard\f0\li360\cf3\i\b0\fs" & sn(18).ToString & "     " & Mid(msg, 7) & " \li0\i0\fs" & sn(24).ToString & "\pard"
                                    Else
                                        _Desc += "\par\pard\f0\li360\cf2\i0\b0 " & msg & " \li0"
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            ' The layout is: header, summary, a ":-" rule, then the pre-run and task descriptions.
            ' With no execution notes _Summary is empty, so the text opens with that rule.
            _Summary = RTFHeader(2) & _Summary & "\par\cf7 :- " & _Desc
            mRtfDialog.Rtf = _Summary
            InsertTextLink()

            If Not IsNothing(ThisTaskData) Then
                If IsNothing(ActiveTaskdata) Then
                    ActiveTaskdata = New wfTaskBase
                End If
                ActiveTaskdata.ShallowClone(ThisTaskData)
            End If
            mRtfDialog.Refresh()
            mRtfDialog.SettingUp = False

            DrawLines()
            mRtfDialog.Visible = True
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the export copy in a new RTFForm that is given no parent here. It uses export colours
    ''' and fixed sizes, with no pre-run notes and no ":-" rules. The workflow name line is written
    ''' only with the first execution note.
    ''' </summary>
    Private Sub CreatePrintVersion(Optional d_Type As Integer = -1, Optional groupindex As Integer = -1, Optional taskindex As Integer = -1)
        '--------------------------------------------------------------------------------
        ' Function to format the data into an RTF description
        '--------------------------------------------------------------------------------
        If Not IsNothing(mRtfPrint) Then mRtfPrint.Dispose()
        mRtfPrint = New RTFForm
        mRtfPrint.SettingUp = True
        mRtfPrint.Visible = False
        Try

            If d_Type = -1 Then d_Type = Desc_type
            If groupindex = -1 Then groupindex = Group_Index
            If taskindex = -1 Then taskindex = Task_Index
            Dim taskCount As Integer = 0
            Dim oldsummary As String = ""
            Dim thisTask As wfTaskGroup
            Dim tasktype As EnumTaskType
            Dim groupind As Integer
            Dim Grpind_max As Integer
            Dim TempArr() As String
            Dim prev_BasicProtocolGroupNo As Integer = -1
            Dim prev_BasicProtocolTaskNo As Integer = -1
            Dim stype As String = ""
            ' Get the Groups and tasks numbers required for the description
            Dim workflow As wfWorkflow = m_viewController.Workflow
            If d_Type = DescriptionType.Process Then
                groupind = groupindex
                Grpind_max = groupind
            Else
                If d_Type = DescriptionType.Workflow Then
                    groupind = 0
                    Grpind_max = TaskGroup_Max
                End If
            End If
            _Summary = ""
            _Desc = ""
            ' Go through each Task Group, one at a time
            For groupind = 0 To workflow.TaskGroups.Count - 1
                thisTask = workflow.TaskGroups.Item(groupind)
                ' Store ths group task type
                tasktype = thisTask.TaskType
                For tasklistindex = 0 To thisTask.Tasks.Count - 1   ' count the number of tasks in this group
                    '       Get the details of the task
                    Dim ln = thisTask.Tasks.Item(tasklistindex)
                    If (thisTask.Tasks.Count - 1 > 0) Then
                        _Desc += "\par\par\pard\cf2\ul\b\i0\f0\fs24 " & (groupind + 1).ToString & Helpers.GetSequentialTaskLetter(tasklistindex) & "  " & ln.Name & "\b0\ul0"
                    Else
                        _Desc += "\par\par\pard\cf2\ul\b\i0\f0\fs24 " & (groupind + 1).ToString & "  " & ln.Name & "\b0\ul0"
                    End If
                    TempArr = Nothing
                    prev_BasicProtocolGroupNo = -1
                    prev_BasicProtocolTaskNo = -1

                    '  Get the Execution Notes and insert them into the summary.
                    Dim eNotemsgs As List(Of wfMessageEventArgs) _
                        = m_viewController.Messages.FindAll(Function(p) p.MessageID = EnumMessageID.ExecutionNote And p.GroupNo = ln.GroupNo And p.TaskNo = ln.TaskNo)
                    If Not IsNothing(eNotemsgs) AndAlso eNotemsgs.Count > 0 Then
                        For ctr = 0 To eNotemsgs.Count - 1
                            Dim pMsgData As wfMessageEventArgs = eNotemsgs.Item(ctr)
                            Dim Msg = pMsgData.Message.Trim()
                            If _Summary.Length = 0 Then
                                _Summary += "\pard\cf2\b\f0\fs28 Workflow: " & _WFName & " \par\par"
                                _Summary += "\pard\cf2\i\b\f0\fs24 Summary \b0\i0\par"
                                _Summary += "\pard\fs6\par"
                                _Summary += "\pard\sl50\cf1\fs20 " & Trim(Msg)
                            Else
                                If Msg.StartsWith("+") Then
                                    _Summary = _Summary & Mid(Msg, 2)
                                Else
                                    _Summary += "\pard\fs6\par"
                                    _Summary += "\par\pard\sl50\cf1\fs20 " & Trim(Msg)
                                End If
                            End If
                        Next
                    End If


                    '  Get the End of Task notes and apend them to the description.
                    Dim tNotemsgs As List(Of wfMessageEventArgs) _
                        = m_viewController.Messages.FindAll(Function(p) p.MessageID = EnumMessageID.DescriptionNote And p.GroupNo = ln.GroupNo And p.TaskNo = ln.TaskNo)
                    If Not IsNothing(tNotemsgs) AndAlso tNotemsgs.Count > 0 Then
                        For Each eTnote In tNotemsgs
                            Dim msg = eTnote.Message.Trim()
                            ' Only an exact-case "{endTask}" prefix matches here. It is also nine
                            ' characters, so Mid(msg, 10) keeps the rest.
                            If msg.StartsWith("{endTask}") Then

                                _Desc += "\par\pard\cf4\i\b\f0\fs20 " & Trim(Mid(msg, 10)) & "\b0\i0"
                            Else
                                msg = Editor.InsertVariableData(msg, groupind, tasklistindex)
                                If msg.StartsWith("+") Then
                                    _Desc += " " & msg
                                Else
                                    _Desc += "\par\pard\cf1\i0\f0\fs20 " & msg
                                End If
                            End If
                        Next
                    End If
                Next
            Next
            ' The summary is followed directly by the task descriptions, with no separator.
            _Summary = RTFHeader(3) & _Summary + _Desc
            mRtfPrint.Rtf = _Summary
            InsertTextLink(True)

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Sub DrawLines()

        ' Lines from the previous pass are hidden and dropped first. Zoom moves the markers, and
        ' DrawLines runs again after every zoom click.
        For i = 0 To NoOfLines
            mLines(i).Visible = False
            mLines(i).Dispose()
            mLines(i) = Nothing
        Next
        NoOfLines = -1
        Dim nop As Integer = -1
        Dim oldPoint As Point
        Dim FindString As String = ":-"
        Do
            ' Each search starts five characters past the previous hit. The first search starts at
            ' index 0, because nop begins at -1. A hit at index 0 ends the loop, so a ":-" marker
            ' must never be the very first character.
            nop = mRtfDialog.Find(FindString, If(nop < 0, 0, nop + 5), RichTextBoxFinds.WholeWord)

            If nop > 0 Then

                NoOfLines += 1
                '----------------------------------------------------------------------
                ' Create new lines
                '----------------------------------------------------------------------
                oldPoint = mRtfDialog.GetPositionFromCharIndex(nop)
                ReDim Preserve mLines(NoOfLines)
                mLines(NoOfLines) = New RC_Line
                With mLines(NoOfLines)
                    .Parent = mRtfDialog
                    .Color = Color.White
                    .LineWidth = 2
                    ' Each line sits sn(10) below the top of its ":-" marker and spans the full
                    ' width of the box.
                    .Top = oldPoint.Y + sn(10)
                    .Left = 0
                    .Width = mRtfDialog.Width
                End With
            Else
                Exit Do
            End If

        Loop

    End Sub

    ''' <summary>
    ''' Replaces each &lt;...&gt; tag in the chosen box with task data, for example "&lt;Load
    ''' [INPUTGROUP],2,0&gt;". That tag becomes "Load " followed by the InputGroupDesc of group 2,
    ''' task 0. The whole tag, angle brackets included, is overwritten. With ExportOnly the print
    ''' box is used and tags become plain text.
    ''' </summary>
    Sub InsertTextLink(Optional ExportOnly As Boolean = False)
        ' These are Static, so indices from the last comma tag carry over to later tags and later
        ' calls. A tag without indices uses them.
        Static wf_GroupIndex As Integer
        Static wf_TaskIndex As Integer
        Dim i As Integer
        Dim startpos As Integer
        Dim endpos As Integer
        Dim IndxEnd As Integer
        Dim FullFindTxt As String = String.Empty
        Dim FullReplaceText As String = String.Empty
        Dim FindText As String = String.Empty
        Dim ReplaceText As String = String.Empty
        Dim insertText As String = String.Empty
        Dim WholeTag As String = String.Empty
        Dim WholeTextSplit() As String = Nothing
        Dim IsaLink As Boolean = False
        Dim elp As RTFForm = Nothing
        Dim newcode As Boolean = False
        If ExportOnly Then
            elp = mRtfPrint
        Else
            elp = mRtfDialog
        End If
        Try

            Do
                newcode = False
                i = i + 1
                ' At most 199 tags are handled per call. The cap also ends the loop when a tag is
                ' never replaced.
                If i >= 200 Then Exit Sub
                ' The search always restarts at the beginning, relying on each replacement
                ' removing its "<". A "<" at index 0 ends processing.
                startpos = elp.Find("<")
                If startpos > 0 And startpos <> Len(Me.Text) Then
                    endpos = elp.Find(">", startpos, RichTextBoxFinds.None)
                Else
                    Exit Sub
                End If
                If startpos > 0 And endpos > 0 Then

                    elp.SelectionStart = startpos
                    elp.SelectionLength = (endpos - startpos) + 1

                    FullFindTxt = elp.SelectedText
                    WholeTag = Replace(FullFindTxt, "<", "")   ' to allow for looking for command words for links
                    WholeTag = Replace(WholeTag, ">", "")
                    ' Now only deal with input groups

                    If InStr(FullFindTxt, ",") > 0 Then ' Tis is input group
                        ' Indices are parsed with CInt. Text that is not a number raises an
                        ' exception, and the Catch logs it and ends the whole pass.
                        If Authority.IsAuthorised(EnumPermission.Operator) Then
                            WholeTextSplit = Split(WholeTag, ",")
                            wf_GroupIndex = CInt(WholeTextSplit(1))
                            wf_TaskIndex = CInt(WholeTextSplit(2))
                            ' In this branch ReplaceText is set only by the bracket check below,
                            ' so such a tag needs a [NAME] part.
                            FindText = WholeTextSplit(0)
                            insertText = ""
                        Else
                            WholeTextSplit = Split(WholeTag, ",")
                            FindText = WholeTextSplit(0)
                            ReplaceText = WholeTag
                            FullReplaceText = ReplaceText
                            newcode = False
                        End If

                    Else

                        FindText = WholeTag
                        ReplaceText = WholeTag
                        FullReplaceText = ReplaceText
                        newcode = False

                    End If
                Else
                    Exit Sub
                End If
                ' always check for input / output / Reagent group
                Dim IndxStart As Integer = InStr(FindText, "[")
                If IndxStart > 0 Then IndxEnd = InStr(FindText, "]")
                If IndxStart > 0 And IndxEnd > 0 Then
                    ' For "Load [INPUTGROUP]", FullReplaceText is "[INPUTGROUP]" and ReplaceText
                    ' is "INPUTGROUP".
                    FullReplaceText = Mid(FindText, IndxStart, (IndxEnd - IndxStart) + 1)
                    ReplaceText = Mid(FindText, IndxStart + 1, IndxEnd - IndxStart - 1)
                    newcode = False
                End If
                ' Add any special behaviors for each of the task groups
                If ReplaceText > "" Then


                    ' This is reached only with a non-empty ReplaceText. When it is empty nothing
                    ' is replaced, and the same tag is found again until the cap.
                    Dim taskData As Desc_Data = DescData(wf_GroupIndex)(wf_TaskIndex)
                    Select Case SysTools.Unify(ReplaceText)
                        Case "INPUTGROUP", "INPUTGROUPNAME"    '  Replace with Input group name

                            insertText = EditWorkFlow.TaskGroups(wf_GroupIndex).Tasks(wf_TaskIndex).InputGroupDesc
                            WholeTag = String.Format("[INPUTGROUP], {0}, {1}", wf_GroupIndex, wf_TaskIndex)


                        Case "OUTPUTGROUP", "OUTPUTGROUPNAME"

                            insertText = EditWorkFlow.TaskGroups(wf_GroupIndex).Tasks(wf_TaskIndex).OutputGroupDesc
                            WholeTag = String.Format("[OUTPUTGROUP], {0}, {1}", wf_GroupIndex, wf_TaskIndex)


                        Case "REAGENTGROUP", "REAGENTGROUPNAME", "AUXGROUP", "AUXGROUPNAME"

                            insertText = EditWorkFlow.TaskGroups(wf_GroupIndex).Tasks(wf_TaskIndex).AuxGroupDesc
                            WholeTag = String.Format("[REAGENTGROUP], {0}, {1}", wf_GroupIndex, wf_TaskIndex)

                        Case "INPUTID", "INID", "INPUTGROUPID", "INGROUPID"
                            ' The ID cases append "s" to the stored ID.
                            insertText = EditWorkFlow.TaskGroups(wf_GroupIndex).Tasks(wf_TaskIndex).InputGroupID & "s"
                            WholeTag = String.Format("[INPUTGROUP], {0}, {1}", wf_GroupIndex, wf_TaskIndex)

                        Case "OUTPUTID", "OUTID", "OUTPUTGROUPID", "OUTGROUPID"
                            insertText = EditWorkFlow.TaskGroups(wf_GroupIndex).Tasks(wf_TaskIndex).OutputGroupID & "s"
                            WholeTag = String.Format("[OUTPUTGROUP], {0}, {1}", wf_GroupIndex, wf_TaskIndex)


                        Case "AUXID", "AUXGROUPID"
                            insertText = EditWorkFlow.TaskGroups(wf_GroupIndex).Tasks(wf_TaskIndex).AuxGroupID & "s"
                            WholeTag = String.Format("[REAGENTGROUP], {0}, {1}", wf_GroupIndex, wf_TaskIndex)

                        Case "INPUTINDEX", "ININDEX", "INPUTGROUPINDEX", "INGROUPINDEX"    '  Replace with Input group name
                            ' The index cases render as text; index 3 gives "Group 3".
                            insertText = String.Format("Group {0}", EditWorkFlow.TaskGroups(wf_GroupIndex).Tasks(wf_TaskIndex).InputGroupIndex)
                            WholeTag = String.Format("[INPUTGROUP], {0}, {1}", wf_GroupIndex, wf_TaskIndex)


                        Case "OUTPUTINDEX", "OUTINDEX", "OUTPUTGROUPINDEX", "OUTGROUPINDEX"

                            insertText = String.Format("Group {0}", EditWorkFlow.TaskGroups(wf_GroupIndex).Tasks(wf_TaskIndex).OutputGroupIndex)
                            WholeTag = String.Format("[OUTPUTGROUP], {0}, {1}", wf_GroupIndex, wf_TaskIndex)


                        Case "AUXINDEX", "AUXGROUPINDEX"

                            insertText = String.Format("Group {0}", EditWorkFlow.TaskGroups(wf_GroupIndex).Tasks(wf_TaskIndex).AuxGroupIndex)
                            WholeTag = String.Format("[REAGENTGROUP], {0}, {1}", wf_GroupIndex, wf_TaskIndex)


                        Case Else

                            ' An empty or Nothing value leaves insertText as it was before this
                            ' tag.
                            Dim data As String = taskData.Variables.Item(taskData.IndexOfVariable(ReplaceText, True)).Value
                            '  and the description data is not null or < empty
                            If Not IsNothing(data) AndAlso data <> String.Empty Then
                                insertText = data
                            End If

                    End Select

                    ' Only the [NAME] part is swapped; the rest of the tag text is kept.
                    insertText = Replace(FindText, FullReplaceText, insertText)
                    If Not ExportOnly Then
                        If newcode = True Then
                            elp.InsertLink(insertText, WholeTag, startpos, True)
                        Else
                            elp.SelectionStart = startpos
                            elp.SelectionLength = FullFindTxt.Length
                            elp.SelectedText = insertText
                        End If
                    Else
                        ' Race text links to be just text
                        elp.SelectionStart = startpos
                        elp.SelectionLength = FullFindTxt.Length
                        elp.SelectedText = insertText
                    End If

                    Dim txt As String = elp.Text
                    ' With RegexOptions.None the leading ^ anchors to the start of the whole text,
                    ' so at most one match, at index 0, is coloured. The regex runs over the full
                    ' text after every replacement.
                    Dim m1 As New System.Text.RegularExpressions.Regex("^((ht|f)tp(s?)\:\/\/|~/|/)?([\w]+:\w+@)?([a-zA-Z]{1}([\w\-]+\.)+([\w]{2,5}))(:[\d]{1,5})?((/?\w+/)+|/?)(\w+\.[\w]{3,4})?((\?\w+=\w+)?(&\w+=\w+)*)?",
                                                                   System.Text.RegularExpressions.RegexOptions.None)

                    Dim mc As System.Text.RegularExpressions.MatchCollection = m1.Matches(txt)

                    Dim m As System.Text.RegularExpressions.Match

                    For Each m In mc
                        elp.Select(m.Index, m.Length)
                        elp.SelectionColor = Color.Red
                    Next
                End If
            Loop
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Sub SetArrows()
        '--------------------------------------------------------------------------------
        ' Set arrow buttons
        '--------------------------------------------------------------------------------
        If mRtfDialog.Top >= 0 Then dwnArrow.Enabled = False Else dwnArrow.Enabled = True
        ' Top runs from 0 down to -(Height - viewport height); for example, Height 1000 and a 400
        ' viewport give 0 to -600. Down is disabled at 0, and Up is disabled once the bottom is
        ' reached.
        If Math.Abs(mRtfDialog.Top) >= (mRtfDialog.Height - DialogScroller.Height) Then UpArrow.Enabled = False Else UpArrow.Enabled = True
    End Sub

    Private Sub Changescroll(sender As Object, topvalue As Single)
        SetArrows()
    End Sub
#Region "Dialog Buttons"

    Private Sub UpArrow_Click(sender As Object, e As System.EventArgs)
        '--------------------------------------------------------------------------------
        If Math.Abs(mRtfDialog.Top) < (mRtfDialog.Height - DialogScroller.Height) Then
            ' Each click moves by a quarter of the viewport, e.g. 100 for a 400 viewport. The move
            ' is clamped so the bottom of the text stops at the bottom of the viewport.
            mRtfDialog.Top = mRtfDialog.Top - (DialogScroller.Height * 0.25)
            If Math.Abs(mRtfDialog.Top) > (mRtfDialog.Height - DialogScroller.Height) Then mRtfDialog.Top = -1 * (mRtfDialog.Height - DialogScroller.Height)
        End If
        SetArrows()
    End Sub

    Private Sub DwnArrow_Click(sender As Object, e As System.EventArgs)
        '--------------------------------------------------------------------------------
        If mRtfDialog.Top < 0 Then
            mRtfDialog.Top = mRtfDialog.Top + (DialogScroller.Height * 0.25)
            If mRtfDialog.Top > 0 Then mRtfDialog.Top = 0
        End If
        SetArrows()
    End Sub

    Private Sub LinkClicked(sender As Object, e As System.Windows.Forms.LinkClickedEventArgs)

    End Sub
    Private Sub Dialog_ContentsResized(sender As Object, e As System.Windows.Forms.ContentsResizedEventArgs)
        '--------------------------------------------------------------------------------
        ' When the contents of the TextBox are resized then some text etc may be hidden
        ' below the bottom (or right) of the window. Set the window height/width to the
        ' new text height/width so that all text can be seen
        '--------------------------------------------------------------------------------
        If mRtfDialog.Height < (e.NewRectangle.Height + 10) Then
            ' Height only grows here, to content height plus 10, and never drops below the
            ' viewport. DialogZoom resets it first so it can shrink.
            If (e.NewRectangle.Height + 10) > DialogScroller.Height Then
                mRtfDialog.Height = (e.NewRectangle.Height + 10)
            Else
                mRtfDialog.Height = DialogScroller.Height
            End If
        End If
        ' The arrows are shown only when the text is taller than the viewport.
        If mRtfDialog.Height > DialogScroller.Height Then
            UpArrow.Visible = True
            dwnArrow.Visible = True
        Else
            UpArrow.Visible = False
            dwnArrow.Visible = False
        End If
        mRtfDialog.Width = DialogScroller.Width - mRtfDialog.Left
    End Sub
#End Region

#Region " Folder and JobSheet Buttons"

    Private Sub ButZoom_click(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs)
        Dim FirstText As String = sender.Text
        Select Case FirstText
            Case "+"
                ' Zoom changes in steps of 0.1. ZoomSetting itself is not clamped; the limits come
                ' only from SetZoombuts disabling the buttons.
                ZoomSetting = ZoomSetting + 0.1!
            Case "1:1"
                ZoomSetting = 1!
            Case "_"
                ZoomSetting = ZoomSetting - 0.1!
        End Select
        DialogZoom()
        SetZoombuts()
        ' Lines are redrawn because zoom moves the ":-" markers.
        DrawLines()
    End Sub

    Private Sub DialogZoom()
        ' Height is reset to the viewport so the resize event can set it for the new zoom. Top is
        ' then clamped so no blank space shows below the text.
        mRtfDialog.Height = DialogScroller.Height   ' above zoom doesn't always work
        mRtfDialog.ZoomFactor = ZoomSetting
        If Math.Abs(mRtfDialog.Top) + DialogScroller.Height > mRtfDialog.Height Then mRtfDialog.Top = (-1) * (mRtfDialog.Height - DialogScroller.Height)

    End Sub

    Private Sub SetZoombuts()
        If mRtfDialog.ZoomFactor = 1 Then
            ButZoom(1).Enabled = False
            ButZoom(1).HLState = False
        Else
            ButZoom(1).Enabled = True
        End If
        ' Minus is disabled at 0.7 or below, plus at 2 or above, and 1:1 at exactly 1.
        If mRtfDialog.ZoomFactor <= 0.7 Then
            ButZoom(2).Enabled = False
            ButZoom(2).HLState = False
        Else
            ButZoom(2).Enabled = True
        End If
        If mRtfDialog.ZoomFactor >= 2 Then
            ButZoom(0).Enabled = False
            ButZoom(0).HLState = False
        Else
            ButZoom(0).Enabled = True
        End If

    End Sub

#End Region

#Region "Main Menu Buttons"
    ''' <summary>
    ''' Every click is logged to the audit trail before dispatch, including tags that no Case
    ''' handles.
    ''' </summary>
    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
        '--------------------------------------------------------------------------------
        ' Page Menus
        '--------------------------------------------------------------------------------
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.ButtonClick_Label.ToString(), sender.Text)

        Try
            Select Case CStr(sender.Tag)
                Case "Accept Changes"

                    ' Msg.dialogMessage carries the result to the owner: "CHANGE" on accept, ""
                    ' from Back_Click. Dispose also runs Description_Disposed, which disposes the
                    ' controller.
                    Msg.dialogMessage = "CHANGE"
                    Me.Hide()
                    Me.Close()
                    Me.Dispose()

                Case "Export"

                    Selector_Workflow.LoadForm(Me, ListDisplay.Export, _WFName & "_Desc.rtf")
                    Selector_Workflow.ShowDialog()
                    ' An empty value or "absent" skips the save. Anything else is appended to
                    ' SystemSettings.DescPath as the file name.
                    If Not String.IsNullOrEmpty(Msg.dialogMessage) AndAlso Msg.dialogMessage <> "absent" Then
                        ' Passing True routes to CreatePrintVersion, which builds a fresh
                        ' mRtfPrint using the export colour table.
                        FormatDescription(-1, -1, -1, True)
                        mRtfPrint.SaveFile(SystemSettings.DescPath & Msg.dialogMessage, RichTextBoxStreamType.RichText)
                    End If

                Case "Print"
                    FormatDescription(-1, -1, -1, True)
                    PrintRichTextBox.rtfPrintPreview(mRtfPrint, "Test Heder", "Test Footer")

                    Selector_Workflow.LoadForm(Me, ListDisplay.Export, _WFName & "_Desc.rtf")
                    Selector_Workflow.ShowDialog()
                    If Not String.IsNullOrEmpty(Msg.dialogMessage) AndAlso Msg.dialogMessage <> "absent" Then
                        FormatDescription(-1, -1, -1, True)
                        mRtfPrint.SaveFile(SystemSettings.DescPath & Msg.dialogMessage, RichTextBoxStreamType.RichText)
                    End If

                Case "Export PDF"
                    ' FindSystemTimeZoneById throws for an unknown or missing id; the Catch below
                    ' logs it and no save dialog opens. The zone is formatted by its display name.
                    Dim createdDate As String = m_viewController.Workflow.CreatedDate + String.Format(" ({0})", System.TimeZoneInfo.FindSystemTimeZoneById(m_viewController.Workflow.TimeZone))
                    Dim saveFileDialog1 As New SaveFileDialog
                    saveFileDialog1.Filter = "PDF document (*.pdf)|*.pdf"
                    saveFileDialog1.Title = "Save PDF file"
                    saveFileDialog1.OverwritePrompt = True
                    ' A missing setting gives Nothing, so the dialog opens in its default folder.
                    saveFileDialog1.InitialDirectory = System.Configuration.ConfigurationManager.AppSettings("daltaRaDataDir")
                    saveFileDialog1.DefaultExt = "pdf"
                    If saveFileDialog1.ShowDialog = DialogResult.OK Then

                        ' The PDF is built from m_viewController.Messages, not from the RTF shown
                        ' on screen.
                        PdfFile.CreateFileWorkFlow(saveFileDialog1.FileName, _WFName, createdDate, m_viewController.Messages)
                        Call Messages.ShowMsg("PDF file created successfully", "OK", Nothing, "", False, DateTime.MinValue, "")

                    End If

            End Select
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub
#End Region

#Region " OK and Cancel Buttons"
    Private Sub LoadDescription()
        Try

            ' Deck groups are reset according to the active workflow's runningRestore, or False
            ' when there is none. Errors are only logged, and LoadForm carries on.
            Dim resetDeckGroups = (If(Not IsNothing(ActiveWorkFlow), ActiveWorkFlow.runningRestore, False))
            EditWorkFlow.ResetDeckGroups(resetDeckGroups)
            Me.m_viewController.Workflow = EditWorkFlow
            m_viewController.Start(EnumProcessMode.Desc)
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' After GetSplit, braces, brackets and every capital V are removed, so "{V12}" becomes "12"
    ''' and is returned as 12. Any other leftover text makes the conversion to Integer throw.
    ''' </summary>
    Private Function GetVarID(ByVal txt As String) As Integer
        txt = SysTools.GetSplit(0, txt, "|", False)
        txt = Replace(txt, "{", "")
        txt = Replace(txt, "}", "")
        txt = Replace(txt, "[", "")
        txt = Replace(txt, "]", "")
        txt = Replace(txt, "V", "")
        Return txt
    End Function

    Private Sub ShowSelectBut()
        Me.but_Menu(eMenuButs.Accept).Enabled = True
    End Sub

    Public Sub Back_Click(sender As but_IndentedRound, e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        Msg.dialogMessage = ""

        Me.Hide()
        Me.Close()
        Me.Dispose()
    End Sub


#End Region

End Class
