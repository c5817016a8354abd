Imports daltaRa.Common
Imports daltaRa.Common.AppGlobals
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Workflow
Imports daltaRa.Database
Imports daltaRa.Sampler

''' <summary>
''' This screen is shown before a run to confirm the deck. Confirm sets Common.Msg.dialogReply to OK
''' and Back sets it to Cancel. Both write an audit entry first and then close and dispose the form.
''' </summary>
Public Class Deck_Confirm
    Implements Common.Interfaces_C.iDS
    Implements Interfaces_VB.iFormDisplay_New

    ''' <summary>
    ''' These values index ButFunc: 0 is "Rack Pos." and 1 is "Tube No.", which is the order of
    ''' But_func.
    ''' </summary>
    Private Enum ViewButs
        TubePos
        TubeNo
    End Enum
    Private Enum PosDisplay
        RackPos
        GroupPos
    End Enum


    Private pnlBut As but_Button

    Private ViewTubeNumbering As Obj_Numbering
    Private PrevViewTubeNumbering As Obj_Numbering = Obj_Numbering.ObjNo
    ''' <summary>
    ''' This is indexed by deck group index, and slot 0 is unused. CreateGroupHolder grows it when
    ''' an index passes the upper bound.
    ''' </summary>
    Private RackGroupBut(100) As but_ListButton
    Private GroupDisplayHolder As pnl_SimplePanel
    Private GroupHolder As pnl_SimplePanel
    Private GroupScroller As pnl_SimplePanel
    Private ScrollLeftArrow As but_IndentedRound
    Private ScrollRightArrow As but_IndentedRound


    Private GroupButWidth As Integer
    Private GroupButHeight As Integer
    Private GroupButSpacer As Integer
    ''' <summary>
    ''' The group button width is the holder width divided by this value. For example, a holder of
    ''' 640 gives buttons of 80.
    ''' </summary>
    Private NumbofVisGroups As Integer = 8
    Private LastGroupIndex As Integer
    Private btnCancel As but_Button

    Private GraphicObject As New List(Of List(Of but_TubeButton))
    Private toolsScanned As Boolean
    Private maxInfoHeight As Single = 0

    Private SelectedViewGroup As Integer
    ''' <summary>
    ''' -1 means no rack description is shown. Otherwise this holds the rack or accessory index
    ''' being described.
    ''' </summary>
    Private RackDescActive As Integer = -1
    Private But_func(1) As String
    Private ButFunc(1) As but_Button
    Private lblDesc As pnl_SimplePanel
    Private Msg As but_Button
    Private prevTubeGroupViewed As Integer
    Private noteholder As pnl_SimplePanel
    Private borderwidth As Integer

    ''' <summary>
    ''' Slots 0-15 are deck bays and 16-22 are accessory positions.
    ''' </summary>
    Private TopViewRack(22) As pnl_SimplePanel
    ''' <summary>
    ''' This is indexed by group index. Each list holds the group description followed by its usage
    ''' lines.
    ''' </summary>
    Private DeckGroupWhereUsed() As List(Of String)

    Private pnlGroupInfoBorder As pnl_SimplePanel
    Private pnlGroupInfoScrollHolder As pnl_SimplePanel
    Private pnlGroupInfoHolder As pnl_SimplePanel
    Private pnlGroupInfo As pnl_SimplePanel
    Private pnlWarn As pnl_SimplePanel
    Private showWarning As Boolean
    Private pnlToolListShow As pnl_SimplePanel
    Private butToolListHide As but_SimpleButton
    Private ToolButHolder() As pnl_SimplePanel
    Private ToolUpArrow As but_IndentedRound
    Private ToolDwnArrow As but_IndentedRound
    ''' <summary>
    ''' This stays Nothing until the first tool is added. ShowToolList tests for that before
    ''' checking duplicates.
    ''' </summary>
    Private ToolBut() As but_ListButton = Nothing
    Private listTopBut As Integer = 0
    Private numberofVisibleToolButs = 6
    ''' <summary>
    ''' This holds the highest tool index, not the count. It is -1 when no tool is listed, which is
    ''' why ToolScrollGesture passes it plus 1.
    ''' </summary>
    Private NumberofToolButs = 0
    Public but_Menu(9) As but_Button
    Private MenuArray(8) As String
    Private pnl_Menu As pnl_SimplePanel
    Private Header As but_Button
    Private but_help As Help_Button
    Private but_bat As but_Button
    Private BatteryMeter As Battery_Meter
    Public pnlBatteryPower As pnl_SimplePanel
    Public pnlCommsType As but_Button = Nothing
    Private UpInfoArrow As but_IndentedRound
    Private DwnInfoArrow As but_IndentedRound
    Private butOk As but_SimpleButton
    Private pnlToolListHolder As pnl_SimplePanel
    Private pnlToolScrollHolder As pnl_SimplePanel
    Private pnlToolScroller As pnl_SimplePanel
    Private toolDisplayHeight As Integer

    Private pnlToolPic As New pnl_SimplePanel
    Private pnlWashVol As New but_ListButton

    Private pnlPicHolder As pnl_SimplePanel
    Private PicPanel As pnl_SimplePanel
    Public pnlWait As but_Button

    ''' <summary>
    ''' -1 means no tool picture is open.
    ''' </summary>
    Private SelectedTool As Integer = -1
    Private DeckHolder As pnl_SimplePanel = Nothing
    Private Deckframe As pnl_SimplePanel
    Private AccDeck As pnl_SimplePanel
    Private Deck As pnl_SimplePanel
    Private wash As pnl_SimplePanel
    Private deckindex As TableLayoutPanel
    Private Pos(15) As pnl_SimplePanel
    Private VortexMsg As New pnl_SimplePanel

    Private HeaderPanel_new As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel

    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
    Private DeckScaleFactor As Double
    Private GroupDisplayHeight As Integer
    Private GroupDisplayTop As Integer
    Public editMenuholderleft As Integer

#Region " Load Form "

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Deck_View_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
    End Sub

    Public Sub Loadform(Optional show_Warning As Boolean = False, Optional wfName As String = "", Optional runType As Workflow_Run_2.runType = Workflow_Run_2.runType.Normal)
        Try
            SetStyle(ControlStyles.DoubleBuffer, True)
            SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.UserPaint, True)
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)
            Me.Visible = False

            Header_New.SetSize_New(Me, False, True, True, True)
            Me.Opacity = 0
            ' A restored run is marked in the header title.
            If runType = Workflow_Run_2.runType.Restored Then wfName &= " (restored)"
            DrawHeader_New("Workflow Deck Confirmation//" & wfName)

            showWarning = show_Warning
            GroupColors.LoadColors()
            toolsScanned = True

            ' The array is reset on every load. Slot 0 and any index not used by a group stay
            ' Nothing. Only group indexes that have a group get a list.
            ReDim DeckGroupWhereUsed(0)
            For Each group As wfDeckGroup In Declarations.ActiveWorkFlow.DeckGroups
                If IsNothing(group) = False Then
                    ' This grows the array so that GroupIndex is a valid slot. The list it puts
                    ' there is replaced at once by the line below.
                    DimDeckgroupWhereUsed(group.GroupIndex)
                    DeckGroupWhereUsed(group.GroupIndex) = SetDeckGroupWhereUsed(group.GroupIndex)
                End If
            Next

            Dim cancelBut As New but_Button

            If show_Warning = True Then
                ShowTheWarning()
            End If

            GraphicObject.Clear()

            Dim deckwidth As Integer = SystemSettings.frmPageWidth * 0.9
            Dim deckleft As Integer = SystemSettings.frmPageWidth / 2 - deckwidth / 2

            ' The frame width minus a margin is mapped onto 1370 deck units, then cut by 5%. For
            ' example, a frame of 1500 with sn(50)=50 gives 1450 / 1370 * 0.95 ≈ 1.0055, so ds(55)
            ' comes to 55.
            DeckScaleFactor = (Skin.Background.FrameSize_Width - sn(50)) / 1370 * 0.95

            ' DeckHolder, Deckframe, Deck and Pos are read right after this call, so it must come
            ' before every layout step below.
            DeckDisplay.DrawDeck(Me, DeckHolder, Deckframe, AccDeck, Deck, wash, deckindex, Pos, DeckDisplay.DeckPage.Confirm, DeckScaleFactor)

            DrawVortexMixerMsg()

            ' pnlWarn is created only by ShowTheWarning when show_Warning is True. The deck sits
            ' 5 pixels below the warning panel, or below the frame top when there is none.
            If IsNothing(pnlWarn) Then
                DeckHolder.Top = Skin.Background.FramePos_top + Skin.Background.Frame_BorderWidth + sn(5)
            Else
                DeckHolder.Top = pnlWarn.Top + pnlWarn.Height + sn(5)
            End If
            DeckHolder.Left = Skin.Background.FramePos_left + Skin.Background.Frame_BorderWidth + sn(5)

            ' Order matters. ShowToolList sizes itself from DeckHolder and GroupDisplayHolder, so
            ' the group strip must be built first. The tool picture and wash volume panels are
            ' then placed against pnlToolListHolder.
            DrawGroupButtons()
            DrawTubeNumberingButs()

            ShowToolList()
            DrawToolPicHolder()
            DrawWashVolumeHolder()

            ' The group strip stays hidden while racks are installed. InstallRacks shows it again
            ' at the end, but only when gWFRacks exists.
            GroupDisplayHolder.Visible = False
            SelectedViewGroup = -1

            ' A rack drawing failure is logged so that the rest of the form, including the confirm
            ' and back paths, still loads.
            Try
                InstallRacks()
            Catch ex As Exception
                WriteDebugError(ex)
            End Try


            RunCommands.ConnectToDaltara(False, False, False, True, True, True)
            ' This subscribes to a shared event. FormClosing removes the handler so that a closed
            ' form is not called or kept alive.
            AddHandler Editor_Settings.SettingsChanged, AddressOf OnSettingsChanged

        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The message fills the gap above Deck inside Deckframe and is centred on the deck. It is 1.3
    ''' times the text width, and corners of half the height round its ends. It stays hidden until a
    ''' vortex mixer is found.
    ''' </summary>
    Private Sub DrawVortexMixerMsg()
        With VortexMsg
            .Parent = Deckframe
            Set_SimplePanel_New(VortexMsg)
            .Top = sn(6)
            .Height = Deck.Top - (.Top * 2)
            .Text = "Vortex Mixer Installation Required"
            .ForeColor = Color.White
            .ColorFillSolid = Color.LightSeaGreen
            .TextMargin = New Padding(sn(5), 0, sn(5), 0)
            .TextAlign = ContentAlignment.MiddleCenter
            .Width = SysTools.GetTextWidth(.Text, VortexMsg, VortexMsg.Font) * 1.3
            .Left = Deck.Left + (Deck.Width / 2) - (.Width / 2)
            .Corners.All = (.Height / 2) - 0.5
            .Visible = False
        End With

    End Sub

    ''' <summary>
    ''' This acts only while toolsScanned is False. It sets the flag first, so it runs at most once
    ''' until the flag is cleared.
    ''' </summary>
    Private Sub OnSettingsChanged(sender As Object)
        If toolsScanned = False Then
            toolsScanned = True
            ShowHeader()

            For index = 0 To ToolBut.Count - 1
                SetForToolScanned(index)
            Next
        End If
    End Sub

    Private Sub OnGraphicCommand(sender As Object, args As Common.wfGraphicEventArgs)
        Graphics_Interpreter.Active_Form = Me
        If SystemSettings.showOnGraphics Then System.Console.WriteLine("OnGraphics = " & Graphics_Interpreter.Active_Form.Name & ": " & args.GraphicMessageID.ToString)
        Try
            ' When the event is raised off the UI thread, it is forwarded to the UI thread with
            ' Invoke.
            If Me.InvokeRequired Then
                Dim d As New wfGraphicEventDelegate(AddressOf Graphics_Interpreter.Graphic_Handler)
                Me.Invoke(d, New Object() {args})
            Else
                Graphics_Interpreter.Graphic_Handler(args)
            End If
        Catch ex As Exception
            WriteDebug(ex.ToString)
        End Try
    End Sub

    Private Sub DrawHeader_New(header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, HeaderPanel_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(HeaderPanel_new, header_Text)
    End Sub


#End Region

#Region "Numbering"

    Private Sub DrawTubeNumberingButs()
        Dim DotsPerCMHorizontal As Single = 0.9 * DotsPer_CM_X
        Dim DotsPerCMVertical As Single = 0.9 * DotsPer_CM_Y

        pnlBut = New but_Button
        With pnlBut

            .Parent = Me
            Button_Settings.Set_SimplePanel(pnlBut)
            .BorderShow = False
            .Height = 38
            .Top = Skin_1.Skin.Background.FramePos_bottom - .Height - 10
            .Width = 160
            .Left = Skin_1.Skin.Background.FramePos_right - .Width - 10
            .Margin = New Padding(0)
            .Padding = New Padding(0)
            .TextMargin = New Padding(0)
            .TextAlign = ContentAlignment.TopCenter
            .Text = "Display"
            .Font = eFont.Font("Arial", 8, 0)
            .BackColor = Color.Transparent
            .Enabled = True
            .BringToFront()
            .Visible = False
        End With
        ' These texts must match the Case labels in TubeNumbering_click exactly, or the click does
        ' nothing.
        But_func(0) = "50,1,Rack Pos.,L," & EnumPermission.none.ToString
        But_func(1) = "50,1,Tube No.,L," & EnumPermission.none.ToString
        FunctionButtons.CreateFunctionStrip(pnlBut, But_func, ButFunc, MeasureType.Percentage, 0, 1, 0, 15)
        For i = 0 To 1
            ButFunc(i).Font = eFont.Font("Arial", 10, 0)
            ButFunc(i).TextMargin = New Padding(0, 2, 0, 0)
            ButFunc(i).Tag = i + 1
            AddHandler ButFunc(i).ButMouseUp, AddressOf TubeNumbering_click
        Next

    End Sub

    ''' <summary>
    ''' The array only grows. A group number already within bounds keeps its slot as it is.
    ''' </summary>
    Private Sub DimDeckgroupWhereUsed(groupNo As Integer)
        If groupNo >= DeckGroupWhereUsed.Count Then
            ReDim Preserve DeckGroupWhereUsed(groupNo)
            DeckGroupWhereUsed(groupNo) = New List(Of String)
        End If
    End Sub

    ''' <summary>
    ''' Element 0 of the returned list is the group's description. Every later element is one usage
    ''' line built by AddDesc.
    ''' </summary>
    Private Function SetDeckGroupWhereUsed(groupNo As Integer) As List(Of String)
        Dim descList As New List(Of String)

        descList.Add(Declarations.ActiveWorkFlow.DeckGroups(groupNo).Description)
        For index = 0 To Declarations.ActiveWorkFlow.TaskGroups.Count - 1
            Dim taskGroup As wfTaskGroup = Declarations.ActiveWorkFlow.TaskGroups(index)
            For index2 = 0 To taskGroup.Tasks.Count - 1
                Dim task As Tasks.Common.wfTaskBase = taskGroup.Tasks(index2)
                ' The ElseIf chain counts a task once, trying input, then aux, then output. The
                ' wash source check below is separate, so one task can add two lines.
                If task.InputGroupIndex = groupNo Then
                    AddDesc(descList, task, task.InputIsType, task.InputObjectType, task.InputGroupID)
                ElseIf task.AuxGroupIndex = groupNo Then
                    AddDesc(descList, task, task.AuxIsType, task.AuxObjectType, task.AuxGroupID)
                ElseIf task.OutputGroupIndex = groupNo Then
                    AddDesc(descList, task, task.OutputIsType, task.OutputObjectType, task.OutputGroupID)
                End If

                'this add wash source groups
                If task.Variables.Contains(EnumVarName.WASH_BUFF_SOURCE_GROUP_INDEX) Then
                    ' Only values containing ":" are checked. The field GetSplit(1, ...) returns
                    ' is compared with the group number.
                    If task.Variables(EnumVarName.WASH_BUFF_SOURCE_GROUP_INDEX).Value.Contains(":") Then
                        If SysTools.GetSplit(1, task.Variables(EnumVarName.WASH_BUFF_SOURCE_GROUP_INDEX).Value, ":") = groupNo Then
                            AddDesc(descList, task, EnumGroupType.Unknown, "WASH SOURCE", 0)
                        End If
                    End If
                End If
            Next
        Next

        Return descList
    End Function

    Private Sub AddDesc(descList As List(Of String), task As Tasks.Common.wfTaskBase, GroupIstype As EnumGroupType, ObjectType As String, GroupID As String)
        Dim prefix As String = String.Empty

        ' The prefix depends on how many lines came before. At count 1, only the group description
        ' is in the list, so a heading is added before the first arrow. Later lines get just the
        ' arrow.
        If descList.Count = 1 Then
            prefix = "This group is used in:" & vbCrLf & "  → "
        ElseIf descList.Count > 1 Then
            prefix = "  → "
        End If

        ' SPEED rows add a line only for the first or last common tool task. Any other task using
        ' the group adds nothing.
        If ObjectType = "SPEED" Then
            If task.IsFirstCommonToolTask Then
                descList.Add(String.Format("{0} for new µSPEed cartridges in the '{1}' task", prefix, task.Name))
            ElseIf task.IsLastCommonToolTask Then
                descList.Add(String.Format("{0} for holding/returning used µSPEed cartridges in the '{1}' task", prefix, task.Name))
            End If
        ElseIf ObjectType = "WASH SOURCE" Then
            descList.Add(String.Format("{0} for a wash source in the '{1}' task", prefix, task.Name))
        Else
            descList.Add(String.Format("{0}""{1}"" task as the ""{2}(s)""", prefix, task.Name, GroupID))
        End If

    End Sub

    Private Sub BtnBack_Click(sender As Object, e As EventArgs)
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.WorkflowDeckBack.ToString)
        Common.Msg.dialogReply = DialogResult.Cancel
        Me.Hide()
        Me.Close()
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Indexes 0-15 are deck bays and 16-22 are accessory positions, which matches TopViewRack(22).
    ''' </summary>
    Public Sub InstallRacks()
        If IsNothing(DeckData.gWFRacks) = False Then

            For i As Integer = 0 To 15
                If DeckDisplay.RackExists(i) Then Install_TopViewRack(i)
                If VortexMixer.IsInstalledAtBay(i) Then Install_TopViewVortexMixers(i)
            Next

            For loopCount As Integer = 16 To 22
                If DeckDisplay.RackExists(loopCount) Then Install_TopViewAccessory(loopCount)
            Next

            Dim tg_count As Integer = 0
            If IsEmptyList(Declarations.ActiveWorkFlow.DeckGroups) = False Then
                ' Group slot 0 is never used. Only groups that are not Nothing count toward the
                ' 100 limit.
                For GroupselectCount As Integer = 1 To Declarations.ActiveWorkFlow.DeckGroups.Count - 1
                    If Not IsNothing(Declarations.ActiveWorkFlow.DeckGroups(GroupselectCount)) Then
                        tg_count += 1
                        If tg_count > 100 Then
                            Messages.DispMsg("Maximum of 100 Tubegroups per workflow can be created and used")
                            Exit For
                        End If
                        ' Errors from creating a group button or drawing its tubes are ignored, so
                        ' one bad group does not stop the rest. "On Error GoTo 0" restores normal
                        ' error handling.
                        On Error Resume Next
                        If IsNothing(RackGroupBut(GroupselectCount)) Then
                            CreateGroupHolder(GroupselectCount)
                        End If
                        Call DeckDisplay.DrawConfirmDeckObjects(Me, TopViewRack, GraphicObject, GroupselectCount)
                        On Error GoTo 0
                    End If
                Next
            End If
            ' RedrawGroups reads RackGroupBut for every group that is not Nothing, so those
            ' buttons must be created first.
            RedrawGroups()
            GroupDisplayHolder.Visible = True
        End If
    End Sub


    ''' <summary>
    ''' The panel is built and subscribed once. Later calls only resize it and reload the image, so
    ''' MouseUp is never subscribed twice.
    ''' </summary>
    Private Sub Install_TopViewRack(Index As Integer)
        Try
            Dim rackPos As Integer = DeckData.gWFRacks(Index).Position

            If IsNothing(TopViewRack(Index)) Then
                TopViewRack(Index) = New pnl_SimplePanel
                With TopViewRack(Index)
                    Pos(Index).ForeColor = Color.White
                    .BackColor = Color.Transparent
                    .Parent = Deck
                    Set_SimplePanel_New(TopViewRack(Index))
                    .BorderWidth = 0
                    .BorderShow = False
                    .BackgroundImageLayout = ImageLayout.Stretch
                    Dim Info As New RackInfo
                    .Tag = Index
                    AddHandler .MouseUp, AddressOf RackSelect_Click
                End With
            End If
            With TopViewRack(Index)
                .BackColor = Color.Gray
                .Margin = New Padding(0)
                ' Each bay is 55 deck units wide. For example, position 3 with MatSpan 2 at a
                ' factor of 1 gives Left 165 and Width 110.
                .Left = rackPos * ds(55)
                .Top = 0
                .Height = ds(330)
                .Width = DeckData.gWFRacks(Index).RackClass.MatSpan * ds(55)
            End With
            TopViewRack(Index).BackgroundImage = SetBitmap(Image.FromFile(Images.Rack_Image(DeckData.gWFRacks(Index), Images.Rack_View.Top)), rackColorTransparent)

            Dim alphaBMPRack As Boolean = False

        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A mixer spanning n bays colours bays Index through Index+n-1. Pos has 16 entries, so the
    ''' span must end by bay 15.
    ''' </summary>
    Private Sub Install_TopViewVortexMixers(Index As Integer)
        Dim span As Integer = BaseDeckForm.GetVortexMixerMatSpanByBayIndex(Index, 2) - 1
        For i = Index To Index + span
            Pos(i).ColorFillSolid = Color.LightSeaGreen
            VortexMsg.Visible = True
        Next
    End Sub

    Private Sub Install_TopViewAccessory(Index As Integer)
        Try
            ' Accessory positions 16-22 map to rows 0-6 of the accessory deck.
            Dim accPos As Integer = DeckData.gWFRacks(Index).Position - 16

            If IsNothing(TopViewRack(Index)) Then TopViewRack(Index) = New pnl_SimplePanel

            ' Class "7712" is drawn as a fixed ds(13) x ds(50) marker on DeckHolder, placed from
            ' the class offsets relative to Deck. It gets no click handler.
            If gWFRacks(Index).ClassID = "7712" Then
                Dim item As DbObject = DeckData.gWFRacks(Index).Objects.Find(Function(x) x.ClassID.Contains("7712"))
                Dim offX As Integer = DeckData.gWFRacks(Index).RackClass.OffsetX
                Dim offY As Integer = DeckData.gWFRacks(Index).RackClass.OffsetY

                Dim XVal As Single = ds(offX)
                Dim YVal As Single = ds(offY)

                With TopViewRack(Index)
                    .Parent = DeckHolder
                    .Width = ds(13)
                    .Height = ds(50)
                    .Corners.All = sn(0)
                    .ColorFillSolid = Color.Green
                    .Left = (Deck.Left + XVal) - (.Width / 2)
                    .Top = (Deck.Top - (Math.Abs(YVal)) - .Height) + ds(25)
                    .BackgroundImageLayout = ImageLayout.Stretch

                    .Tag = Index
                    .BringToFront()
                End With

            Else
                With TopViewRack(Index)
                    .BackColor = Color.Transparent
                    .Parent = AccDeck
                    Set_SimplePanel_New(TopViewRack(Index))
                    .BorderWidth = 0
                    .BorderShow = False
                    .BackgroundImageLayout = ImageLayout.Stretch
                    Dim Info As New RackInfo
                    .Tag = Index
                    AddHandler .MouseUp, AddressOf AccSelect_Click
                End With
                With TopViewRack(Index)
                    .BackColor = Color.Gray
                    .Margin = New Padding(0)
                    .Width = ds(220)
                    .Left = AccDeck.Width - .Width
                    ' Accessories stack in rows of ds(55), right-aligned in AccDeck. For example,
                    ' row 2 with MatSpan 1 at a factor of 1 starts at 110 and is 55 high.
                    .Top = accPos * ds(55)
                    .Height = DeckData.gWFRacks(Index).RackClass.MatSpan * ds(55)
                End With
            End If

            Dim acc_Image As String
            ' An accessory not used by the workflow gets the dimmed image and is flagged as
            ' dimmed.
            If Not DeckData.gWFRacks(Index).IsUsedByWorkflow Then
                acc_Image = Images.Acc_Image(DeckData.gWFRacks(Index), Images.Rack_View.Dimmed)
                TopViewRack(Index)(0) = ImageInfo.enumGraphicDimmed.True
            Else
                acc_Image = Images.Acc_Image(DeckData.gWFRacks(Index), Images.Rack_View.Top)
            End If

            TopViewRack(Index).BackgroundImage = SetBitmap(Image.FromFile(acc_Image), rackColorTransparent)

            Dim alphaBMPAcc As Boolean = False

        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Strings are parsed with Val, so non-numeric text becomes 0. CInt rounds the value before
    ''' scaling, and the scaled result is rounded again to Integer. For example, ds("12.6") with a
    ''' factor of 1.2 gives 13 * 1.2 = 15.6, which becomes 16.
    ''' </summary>
    Public Function ds(ByVal value As Object) As Integer Implements Common.Interfaces_C.iDS.ds
        If TypeOf value Is String Then value = Val(value)
        Return CInt(value) * DeckScaleFactor
    End Function

#End Region

#Region "Warning"

    Private Sub ShowTheWarning()
        If showWarning = True Then
            pnlWarn = New pnl_SimplePanel
            With pnlWarn
                .Parent = Me
                Set_SimplePanel_New(pnlWarn)
                .Left = Skin.Background.FramePos_left + Skin.Background.Frame_BorderWidth + sn(1)
                .Top = Skin.Background.FramePos_top + Skin.Background.Frame_BorderWidth + sn(1)
                .Width = Skin.Background.FrameSize_Width - (2 * (Skin.Background.Frame_BorderWidth - sn(1)))
                .Height = sn(100)
                .ColorFillSolid = Skin.daltaRaLogo.Orange
                .TextAlign = ContentAlignment.TopLeft
                .TextMargin = New Padding(sn(30), sn(10), sn(200), sn(10))
                .Font = eFont.Font("Calibri", 14, FontStyle.Bold)
                .ForeColor = Color.Black
                .Corners = New CornersProperty(Skin.Background.Frame_Corners.All)
                .Corners.LowerLeft = sn(2)
                .Corners.LowerRight = .Corners.LowerLeft
                .BorderWidth = sn(2)
                .BorderShow = True
                Dim seeToolsName As Boolean = True
                .Text = "Ensure only the racks shown below are installed in correct positions" & vbNewLine & " and the required tools are in the tool rack." & vbNewLine & " Tubes must be the same height in each rack and for each deck group"
                .BringToFront()
                .Visible = False
                .Height = SysTools.GetTextHeight(pnlWarn.Text, pnlWarn, pnlWarn.Font) + SysTools.sn(20)
            End With

            Dim butText As String = "Press to Confirm and Continue"
            butOk = New but_SimpleButton
            With butOk
                .Parent = pnlWarn
                .Height = SysTools.GetTextHeight(butText, butOk, butOk.Font) + SysTools.sn(10)
                Skin_1.Set_FunctionButton_New(butOk)
                .Corners.UpperRight = 0
                .Corners.LowerRight = 0
                .ColorFillSolid = Skin_1.Skin.daltaRaLogo.Blue
                .Width = SysTools.GetTextWidth(butText, butOk, butOk.Font) + SysTools.sn(30)
                .Text = butText
                ' The button starts one pixel past the right edge of the warning panel, so the
                ' panel clips it and it stays out of view until ShowConfirm slides it in.
                .Left = pnlWarn.Width + sn(1)
                .Top = pnlWarn.Height / 2 - (.Height / 2)
                AddHandler .ButMouseUp, AddressOf butOK_Click
            End With
        End If
    End Sub

    Private Sub ShowConfirm()
        ' The button is as wide as the tool list column. Its slide ends with its right edge still
        ' one pixel past the warning panel's width.
        butOk.Width = Skin.Background.FramePos_right - pnlToolListHolder.Left
        Dim curpos As Integer = butOk.Left
        Dim endpos As Integer = curpos - butOk.Width
        Dim delta As Integer = -30
        ' The For loop reads its Step once, at -30, so each pass moves the button 30 pixels left
        ' and repaints the warning panel to show the slide.
        For leftPos As Integer = curpos To endpos Step delta
            butOk.Left = leftPos
            pnlWarn.Refresh()
            delta += 3
        Next
        ' The loop stops at the last multiple of 30 that does not pass endpos, so the final
        ' position is set here. For example, a width of 100 gives stops at -30, -60 and -90 from
        ' the start, then this snaps to -100.
        butOk.Left = endpos
        pnlWarn.Refresh()
    End Sub

#End Region

#Region "Show Tool List"

    ''' <summary>
    ''' Tools are listed once each. A later task whose tool name matches a listed button is skipped.
    ''' </summary>
    Private Sub ShowToolList()
        pnlToolListHolder = New pnl_SimplePanel
        With pnlToolListHolder
            .Parent = Me
            Skin_1.Set_SimplePanel_New(pnlToolListHolder)
            .Style = pnl_SimplePanel.eStyle.Vars
            .TextAlign = ContentAlignment.TopCenter
            .BorderWidth = 0
            .BorderShow = False
            .ColorFillSolid = Skin_1.Skin.Panels.PanelColor
            .ForeColor = Color.White
            .Text = "Required Tool List"
            .Height = DeckHolder.Height + GroupDisplayHolder.Height
            .Top = DeckHolder.Top
            .Left = DeckHolder.Left + DeckHolder.Width + sn(5)
            .Width = Skin.Background.FramePos_right - Skin.Background.Frame_BorderWidth - sn(5) - .Left
            .BringToFront()
            .Visible = True
            .Corners.All = sn(30)
            .TextMargin = New Padding(0, sn(5), 0, 0)
            .AuxSpacePercent = 40
            .TextAlign = ContentAlignment.TopRight
            .AuxFont = eFont.Font("Arial", sn(10), FontStyle.Bold)
            .AuxTextMargin = New Padding(0, sn(5), 0, 0)
            .AuxForeColor = Color.Yellow
            .AuxTextAlign = ContentAlignment.TopRight
            ShowHeader()
        End With

        pnlToolScrollHolder = New pnl_SimplePanel
        With pnlToolScrollHolder
            .Parent = pnlToolListHolder
            Skin_1.Set_SimplePanel_New(pnlToolScrollHolder)
            .Top = sn(25)
            .Left = 0
            .Width = pnlToolListHolder.Width - (.Left * 2)
            ' The visible window holds numberofVisibleToolButs rows of sn(44).
            .Height = sn(44) * numberofVisibleToolButs
            .BringToFront()
            .Visible = True
            .TextMargin = New Padding(0, 0, 0, 0)
        End With

        pnlToolScroller = New pnl_SimplePanel
        With pnlToolScroller
            .Parent = pnlToolScrollHolder
            Skin_1.Set_SimplePanel_New(pnlToolScroller)
            .Top = 0
            .Left = 0
            .Width = pnlToolScrollHolder.Width - (.Left * 2)
            .BringToFront()
            .Visible = True
            .TextMargin = New Padding(0, 0, 0, 0)
        End With

        If IsNothing(ToolUpArrow) Then ToolUpArrow = New but_IndentedRound
        With ToolUpArrow
            .Parent = pnlToolListHolder
            Set_ArrowButton_New(ToolUpArrow, ButtonDirection.Up)
            .Tag = "Up"
            .Enabled = False
            .Width = sn(34)
            .Height = sn(34)
            .Left = sn(30)
            .Top = pnlToolListHolder.Height - .Height - sn(7)
            .Visible = True
            AddHandler .ButCLick, AddressOf ToolUpArrow_Click
        End With

        If IsNothing(ToolDwnArrow) Then ToolDwnArrow = New but_IndentedRound
        With ToolDwnArrow
            .Parent = pnlToolListHolder
            Set_ArrowButton_New(ToolDwnArrow, ButtonDirection.Down)
            .Enabled = False
            .Tag = "Down"
            .Width = sn(34)
            .Height = sn(34)
            .Left = pnlToolListHolder.Width - .Width - sn(30)
            .Top = ToolUpArrow.Top
            .Visible = True
            AddHandler .ButCLick, AddressOf ToolDwnArrow_Click
        End With

        ' This starts at -1 so the first tool gets index 0, which AddToolToList needs.
        Dim toolcount As Integer = -1
        Dim toolalreadyused As Boolean = False
        Dim tempTool As daltaRa.Database.DbTool = Nothing
        For i = 0 To Declarations.ActiveWorkFlow.TaskGroups.Count - 1
            If i = 0 AndAlso RunCommands.BarcodeGripperRequired(Declarations.ActiveWorkFlow) Then
                tempTool = RunCommands.GetBarcodeGripperTool(Declarations.ActiveWorkFlow)

                toolcount += 1

                If IsNothing(tempTool) Then
                    AddToolToList(toolcount, Nothing, "Gripper (for barcode read)", "0501")
                Else
                    AddToolToList(toolcount, tempTool)
                End If
            End If

            Dim taskgroup As wfTaskGroup = Declarations.ActiveWorkFlow.TaskGroups(i)
            For j = 0 To taskgroup.Tasks.Count - 1
                Dim task As Tasks.Common.wfTaskBase = taskgroup.Tasks(j)
                Dim serialnumber = task.ToolSerialNo
                If task.ToolClassID <> "" Then
                    ' For tool classes whose type name starts with "XT", the serial number comes
                    ' from the accessory, not from the task.
                    If Data.SysData.UofW.ToolClasses.GetSingle(task.ToolClassID).ToolType.ToString.StartsWith("XT") Then
                        serialnumber = Commands.Accessories.Instance.GetXT_SNo
                    End If
                End If

                If serialnumber <> "" Then
                    tempTool = Data.SysData.UofW.Tools.GetSingle(serialnumber)

                    If IsNothing(ToolBut) Then
                        toolalreadyused = False
                    Else
                        For k = 0 To ToolBut.Count - 1
                            If ToolBut(k).Text = tempTool.Name_SafeGet Then
                                toolalreadyused = True
                                Exit For
                            Else
                                toolalreadyused = False
                            End If
                        Next
                    End If

                    If toolalreadyused = False Then
                        toolcount += 1
                        AddToolToList(toolcount, tempTool)
                    End If
                End If
            Next
        Next

        NumberofToolButs = toolcount
        SetToolListArrows(listTopBut, numberofVisibleToolButs, NumberofToolButs)
    End Sub

    Private Sub DrawWashVolumeHolder()
        pnlWashVol = New but_ListButton
        With pnlWashVol
            .Parent = Me
            .Height = sn(54)
            Set_ListButton_New(pnlWashVol, but_ListButton.eStyle.Task)
            .Style = but_ListButton.eStyle.Task
            .HLStyle = but_ListButton.eHLStyle.HLList
            .HLColorClickSolid = Skin_1.Skin.List.HLColor_Disp
            .AuxSpacePercent = 50
            .LinkLineDirection = ButtonDirection.Left
            .LinkLineWidth = Skin_1.Skin.DefaultLinkLineWidth + sn(3)
            .HL_LineColor = .HLColorClickSolid
            .Font = eFont.Font("Calibri", sn(12), FontStyle.Bold)
            .AuxFont = eFont.Font("Calibri", sn(11), FontStyle.Regular)

            .Left = pnlToolListHolder.Left : .Width = pnlToolListHolder.Width
            .Top = pnlToolListHolder.Top + pnlToolListHolder.Height + sn(5)
            .Text = "Estimated Wash Station Liquid Usage"
            ' For example, a washPumpTime of 90 and a washInletFlowRate of 40 give 90 / 60 * 40 =
            ' 60, shown as "60 mL". Format "#" prints nothing for 0, so zero usage shows as " mL".
            Dim wash_vol = (WF_RUN_TIME.washPumpTime / 60) * WF_RUN_TIME.washInletFlowRate
            .AuxText = Format(wash_vol, "#") & " mL"
            .Margin = New Padding(0)
        End With
    End Sub

    ''' <summary>
    ''' While tools are not scanned, a "Rack Pos" column header flashes. FlashTimer stops the flash
    ''' after 7000 ms, which replaces the designer's 5000.
    ''' </summary>
    Private Sub ShowHeader()
        With pnlToolListHolder
            If toolsScanned = False Then
                .Corners.UpperRight = sn(5)
                .Text = "Required Tool List"
                .AuxText = "Rack Pos"
                Button_Flash.FlashText(pnlToolListHolder, 300, Color.Yellow, Color.Transparent, True)
                FlashTimer.Interval = 7000

                FlashTimer.Enabled = True
                FlashTimer.Start()

            Else
                .Corners.UpperRight = sn(30)

                .Text = "Required Tool List"
                .AuxText = ""
            End If
        End With
    End Sub

    ''' <summary>
    ''' Indexes must arrive in order from 0, because each holder is stacked under
    ''' ToolButHolder(index - 1). Both arrays grow by one per call.
    ''' </summary>
    Private Sub AddToolToList(index As Integer, tool As Database.DbTool, Optional regtext As String = "", Optional toolClassID As String = "")
        ReDim Preserve ToolButHolder(index)
        ToolButHolder(index) = New pnl_SimplePanel
        With ToolButHolder(index)
            .Parent = pnlToolScroller
            .Height = sn(44)
            Set_SimplePanel_New(ToolButHolder(index))
            .Left = 0
            .Width = pnlToolScroller.Width - (.Left * 2)
            .Tag = index
            If index = 0 Then
                .Top = 0
            Else
                .Top = ToolButHolder(index - 1).Top + ToolButHolder(index - 1).Height
            End If
            .AuxSpacePercent = 0
            .TextAlign = ContentAlignment.MiddleRight
            .TextMargin = New Padding(0, 0, sn(2), 0)
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0)
            .Font = eFont.Font("Arial Narrow", sn(12), FontStyle.Bold)
            .ForeColor = Color.Yellow

            AddHandler .GestureMove, AddressOf ToolScrollGesture
            AddHandler .GestureStop, AddressOf ToolScrollreleased
        End With


        ReDim Preserve ToolBut(index)
        ToolBut(index) = New but_ListButton
        With ToolBut(index)
            .Parent = ToolButHolder(index)
            .Height = ToolButHolder(index).Height
            Set_ListButton_New(ToolBut(index))
            .Style = but_ListButton.eStyle.Task
            .HLStyle = but_ListButton.eHLStyle.HLList
            .HLColorClickSolid = Skin_1.Skin.List.HLColor_Disp
            .AuxSpacePercent = 50
            .LinkLineDirection = ButtonDirection.Left
            .LinkLineWidth = Skin_1.Skin.DefaultLinkLineWidth + sn(3)
            .HL_LineColor = .HLColorClickSolid

            .AuxFont = eFont.Font("Calibri", sn(9), FontStyle.Regular)
            .Left = 0
            .Width = ToolButHolder(index).Width
            SetForToolScanned(index)
            .Tag = index
            .Top = 0
            If IsNothing(tool) Then
                .AuxText = ""
                ' With no tool, Name holds the class ID given, or is empty if none was given.
                ' ShowToolPic ignores buttons with an empty Name.
                .Name = toolClassID
                .Text = regtext
            Else
                .AuxText = String.Format("{0}  ( SNo: {1} )", tool.ToolClass.Description, tool.SerialNo)
                .Name = tool.ToolClassID
                .Text = tool.Name
            End If
            .Margin = New Padding(0)
            .Font = eFont.Font(.Font.FontFamily, SysTools.FontSize_ToFit(ToolBut(index), .TextMargin, .Text, 4, sn(13)))
            AddHandler .ButCLick, AddressOf ShowToolPic
            AddHandler .GestureMove, AddressOf ToolScrollGesture
            AddHandler .GestureStop, AddressOf ToolScrollreleased
        End With
        ' The scroller grows to the bottom of the last holder so that scrolling can reach it.
        pnlToolScroller.Height = ToolButHolder(index).Top + ToolButHolder(index).Height
    End Sub

    ''' <summary>
    ''' When tools are not scanned, the holder shows a 1-based rack position, and the extra right
    ''' padding leaves room for it.
    ''' </summary>
    Private Sub SetForToolScanned(index As Integer)
        If toolsScanned = True Then
            ToolBut(index).Padding = New Padding(sn(10), sn(2), sn(10), sn(2))
            ToolButHolder(index).Text = ""
        Else
            ToolBut(index).Padding = New Padding(sn(10), sn(2), sn(20), sn(2))
            ToolButHolder(index).Text = (index + 1).ToString
        End If
    End Sub

    Private Sub DrawToolPicHolder()
        pnlToolPic = New pnl_SimplePanel
        With pnlToolPic
            .Parent = Me
            .Visible = False
            .BringToFront()
            Set_SimplePanel_New(pnlToolPic)
            .ColorFillSolid = Skin_1.Skin.List.HLColor_Disp
            .Corners.LowerLeft = 0
            .Corners.LowerRight = 0
            .Corners.UpperLeft = 0
            .Corners.UpperRight = 0
            .BorderShow = False
            .BorderWidth = 0
            .BackColor = Color.Transparent
            .Top = pnlToolListHolder.Top
            .Width = sn(100)
            .Name = "List Holder Panel"
            .Left = pnlToolListHolder.Left - .Width + 1
            .Height = pnlToolListHolder.Height
            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(0, sn(5), 0, 0)
            .ForeColor = Color.White
        End With

        pnlPicHolder = New pnl_SimplePanel
        With pnlPicHolder
            .Parent = pnlToolPic
            Set_SimplePanel_New(pnlPicHolder)
            .ColorFillSolid = Color.Black
            .Corners.All = sn(8)
            .Top = sn(25)
            .Left = sn(15)
            .Height = pnlToolPic.Height - .Top - sn(10)
            .Width = pnlToolPic.Width - (2 * .Left)
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, {0.0F, 1.0F})
            .BorderShow = True
        End With

        PicPanel = New pnl_SimplePanel
        With PicPanel
            .Parent = pnlPicHolder
            Set_SimplePanel_New(PicPanel)
            .Top = sn(5)
            .Left = sn(5)
            .Height = pnlPicHolder.Height - 2 * .Top
            .Width = pnlPicHolder.Width - 2 * .Left
            .BackColor = Color.Transparent
            .BackgroundImageLayout = ImageLayout.Zoom
        End With
    End Sub

    Private Sub ShowToolPic(sender As but_ListButton, e As EventArgs)
        If sender.Name = "" Then Exit Sub

        ' Clicking the open tool again closes its picture.
        If sender.Tag = SelectedTool Then
            DisplayToolPic(SelectedTool, False)
        Else
            DisplayToolPic(sender.Tag, True, sender)
        End If
    End Sub

    Private Sub DisplayToolPic(index As Integer, status As Boolean, Optional sender As but_ListButton = Nothing)
        ' A close request with no tool open does nothing.
        If status = False And SelectedTool > -1 Then

            ToolBut(SelectedTool).HLState = False
            ToolBut(SelectedTool).BorderShow = True
            ToolBut(SelectedTool).LinkLineShow = False
            pnlToolListHolder.Corners.UpperLeft = sn(30)
            pnlToolListHolder.Corners.LowerLeft = sn(30)
            pnlToolListHolder.Refresh()
            pnlToolPic.Visible = False
            SelectedTool = -1
        ElseIf status = True Then
            If SelectedTool <> -1 Then
                ToolBut(SelectedTool).HLState = False
                ToolBut(SelectedTool).BorderShow = True
                ToolBut(SelectedTool).LinkLineShow = False
                SelectedTool = -1
            End If

            ' An open rack description is closed so that only one detail view shows at a time.
            ShowDesc(-1, False)

            SelectedTool = index
            ToolBut(SelectedTool).HLState = True
            ToolBut(SelectedTool).BorderShow = False
            ToolBut(SelectedTool).LinkLineShow = True
            ' The list's left corners are squared while the picture panel, which overlaps it by 1
            ' pixel, is shown, so the two join.
            pnlToolListHolder.Corners.UpperLeft = 0
            pnlToolListHolder.Corners.LowerLeft = 0
            pnlToolListHolder.Refresh()
            Dim name As String = Data.SysData.UofW.ToolClasses.GetSingle(sender.Name).Icon
            PicPanel.BackgroundImage = Images.GetToolImage(name)
            If toolsScanned = True Then
                pnlToolPic.Text = "On Rack"
            Else
                ' Rack positions are shown 1-based.
                pnlToolPic.Text = String.Format("Rack Pos {0}", sender.Tag + 1)
            End If
            pnlToolPic.Visible = True
        End If
    End Sub

    Private Sub butOK_Click(sender As Object, e As EventArgs)
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.WorkflowDeckConfirmOK.ToString)
        Common.Msg.dialogReply = DialogResult.OK
        Me.Hide()
        Me.Close()
        Me.Dispose()
    End Sub

    Private Sub ShowToolList_X()
        With pnlToolListHolder
            pnlToolListHolder.BringToFront()

            If toolDisplayHeight > pnlToolListHolder.Height Then
                pnlToolListHolder.Height = toolDisplayHeight
            End If
            pnlToolListHolder.Show()
        End With
    End Sub

    Private Sub HideToolPic()
        DisplayToolPic(-1, False)
    End Sub

#End Region

#Region "Group Holder"

    Private Sub DrawGroupButtons()
        GroupButSpacer = sn(4)
        GroupButHeight = sn(60)

        GroupDisplayHeight = GroupButHeight + sn(10)
        GroupDisplayTop = DeckHolder.Top + DeckHolder.Height + sn(5)

        If IsNothing(GroupDisplayHolder) Then GroupDisplayHolder = New pnl_SimplePanel
        With GroupDisplayHolder
            .Parent = Me
            Set_SimplePanel_New(GroupDisplayHolder)
            .Left = DeckHolder.Left
            .Top = GroupDisplayTop
            .Width = DeckHolder.Width
            .Height = GroupDisplayHeight
            .ColorFillSolid = Color.Transparent
            .BringToFront()
            .BorderWidth = 0
            .BorderShow = False
            .Visible = True
        End With

        If IsNothing(GroupHolder) Then GroupHolder = New pnl_SimplePanel
        With GroupHolder
            .Parent = GroupDisplayHolder
            Set_SimplePanel_New(GroupHolder)
            .Left = sn(40)
            .Top = 0
            .Width = GroupDisplayHolder.Width - sn(80)
            .Height = GroupDisplayHeight
            .ColorFillSolid = Color.Transparent
            .BringToFront()
            .Visible = True
        End With
        ' This must run after GroupHolder is sized. CreateGroupHolder sets each button's width
        ' from this value.
        GroupButWidth = CInt(GroupHolder.Width / NumbofVisGroups)

        If IsNothing(GroupScroller) Then GroupScroller = New pnl_SimplePanel
        With GroupScroller
            .Parent = GroupHolder
            Set_SimplePanel_New(GroupScroller)
            .Left = 0
            .Top = 0
            .Height = GroupHolder.Height
            AddHandler .GestureMove, AddressOf ScrollGroups
            Me.Visible = False

        End With

        If IsNothing(ScrollLeftArrow) Then ScrollLeftArrow = New but_IndentedRound
        With ScrollLeftArrow
            .Parent = GroupDisplayHolder
            Set_ArrowButton_New(ScrollLeftArrow, ButtonDirection.Left)
            .Tag = "Left"
            .Enabled = False
            .Width = sn(36)
            .Height = sn(36)
            .Left = sn(1)
            ' The arrow is centred on the strip height less editmenubuffer.
            .Top = ((GroupDisplayHolder.Height - DeckDisplay.editmenubuffer) / 2) - (.Height / 2)
            .Visible = True
            AddHandler .ButCLick, AddressOf ScrollLeftArrow_Click
        End With

        If IsNothing(ScrollRightArrow) Then ScrollRightArrow = New but_IndentedRound
        With ScrollRightArrow
            .Parent = GroupDisplayHolder
            Set_ArrowButton_New(ScrollRightArrow, ButtonDirection.Right)
            .Enabled = False
            .Tag = "Right"
            .Width = sn(36)
            .Height = sn(36)
            .Left = GroupDisplayHolder.Width - .Width - sn(1)
            .Top = ScrollLeftArrow.Top
            .Visible = True
            AddHandler .ButCLick, AddressOf ScrollRightArrow_Click
        End With

        lblDesc = New pnl_SimplePanel
        With lblDesc
            .Parent = Me
            Dim bkColor = Color.FromArgb(70, 0, 70)
            Set_Panel_New(lblDesc)
            .BorderShow = False
            .BorderWidth = sn(0)
            .ColorFillSolid = Color.RoyalBlue
            .Height = sn(50)
            .Corners.All = sn(10)
            ' The rack description label has the same bounds as the group strip, which it replaces
            ' while shown.
            .Top = GroupDisplayHolder.Top
            .Left = GroupDisplayHolder.Left
            .Width = GroupDisplayHolder.Width
            .TextAlign = ContentAlignment.MiddleLeft
            .TextMargin = New Padding(10, 2, 10, 2)
            .ForeColor = Color.LightYellow
            .Font = eFont.Font("Arial", sn(10), FontStyle.Regular)
            .BackColor = Color.Transparent
            .BringToFront()
            .Visible = False
        End With

        Msg = New but_Button
        With Msg
            .Parent = Me
            Button_Settings.Set_Transparent(Msg)
            .Style = but_Button.eStyle.Vars
            .Font = eFont.Font("Webdings", sn(14), FontStyle.Regular)
            .Text = "i"
            .Width = sn(400)
            .Left = Deckframe.Left + sn(30)
            .BringToFront()
            .TextAlign = ContentAlignment.MiddleLeft
            .AuxTextAlign = ContentAlignment.MiddleLeft

            .TextMargin = New Padding(0)
            .ForeColor = Color.Yellow
            .AuxForeColor = Color.Gray
            .BackColor = Color.Transparent
            .Visible = True
            .AuxSpacePercent = 95
            .AuxFont = eFont.Font("Arial", sn(11), FontStyle.Regular)
            .AuxText = "Click on racks or deck group tabs for details"
            .Height = SysTools.GetTextHeight(.Text, Msg, .Font)
            ' The hint line is pinned sn(10) above the bottom of the page.
            .Top = SystemSettings.frmPageHeight - .Height - sn(10)
        End With
        Me.ResumeLayout()


    End Sub

    ''' <summary>
    ''' The panels nest as holder &gt; border &gt; scroll holder &gt; info. Only pnlGroupInfo moves
    ''' when scrolling.
    ''' </summary>
    Private Sub DrawGroupInfoPanels()
        pnlGroupInfoHolder = New pnl_SimplePanel
        With pnlGroupInfoHolder
            .Parent = Me
            Set_SimplePanel_New(pnlGroupInfoHolder)
            .Left = GroupDisplayHolder.Left + GroupHolder.Left - sn(12)
            .Top = GroupDisplayHolder.Top + GroupDisplayHolder.Height
            .Width = GroupHolder.Width + sn(50)
            .Height = Skin.Background.FramePos_bottom - .Top - sn(10)
            .Corners.All = 0
            .BorderWidth = 0
            .BorderShow = False
            .Visible = False
            .Font = eFont.Font("Arial", sn(12), FontStyle.Regular)
            .TextAlign = ContentAlignment.MiddleCenter

        End With

        pnlGroupInfoBorder = New pnl_SimplePanel
        With pnlGroupInfoBorder
            .Parent = pnlGroupInfoHolder
            Set_SimplePanel_New(pnlGroupInfoBorder)
            .Left = 0
            .Top = 0
            .Width = pnlGroupInfoHolder.Width - sn(40)
            .Height = sn(49)
            .Corners.All = sn(15)
            .BorderWidth = sn(2)
            .BorderShow = True
            .Visible = True

        End With

        pnlGroupInfoScrollHolder = New pnl_SimplePanel
        With pnlGroupInfoScrollHolder
            .Parent = pnlGroupInfoBorder
            Set_SimplePanel_New(pnlGroupInfoScrollHolder)
            .Left = sn(20)
            .Top = sn(2)
            .Width = pnlGroupInfoBorder.Width - (.Left * 2)
            .Height = pnlGroupInfoBorder.Height - (.Top * 2)
            .Corners.All = 0
            .BorderWidth = sn(2)
            .BorderShow = False
            .Visible = True
        End With

        pnlGroupInfo = New pnl_SimplePanel
        With pnlGroupInfo
            .Parent = pnlGroupInfoScrollHolder
            Set_SimplePanel_New(pnlGroupInfo)
            .Style = pnl_SimplePanel.eStyle.Task
            .Left = 0
            .Top = 0
            .Width = pnlGroupInfoBorder.Width

            .Height = sn(45)
            .Corners.All = 0
            .BorderWidth = 0
            .BorderShow = False
            .Visible = True
            .Font = eFont.Font("Arial Narrow", sn(12), FontStyle.Regular)
            .TextAlign = ContentAlignment.MiddleLeft
            .ForeColor = Skin.LightBlack
            .AuxSpacePercent = 0
            .AuxFont = eFont.Font("Arial Narrow", sn(12), FontStyle.Regular)
            .AuxTextAlign = ContentAlignment.MiddleLeft
            .AuxForeColor = Skin.LightBlack
            AddHandler .GestureMove, AddressOf ScrollGesture
        End With

        UpInfoArrow = New but_IndentedRound
        With UpInfoArrow
            .Parent = pnlGroupInfoHolder
            Set_ArrowButton_New(UpInfoArrow, ButtonDirection.Up)
            .Visible = True
            .Width = sn(36)
            .Height = sn(36)
            .Left = pnlGroupInfoHolder.Width - .Width - sn(1)
            .Top = sn(5)
            .AuthTask = EnumPermission.none
            AddHandler .ButCLick, AddressOf UPArrow_Click
        End With

        DwnInfoArrow = New but_IndentedRound
        With DwnInfoArrow
            .Parent = pnlGroupInfoHolder
            Set_ArrowButton_New(DwnInfoArrow, ButtonDirection.Down)
            .Visible = True
            .Width = sn(36)
            .Height = sn(36)
            .Left = pnlGroupInfoHolder.Width - .Width - sn(1)
            .Top = pnlGroupInfoHolder.Height - .Height - sn(5)
            .AuthTask = EnumPermission.none
            AddHandler .ButCLick, AddressOf DWNArrow_Click
        End With

    End Sub

    ''' <summary>
    ''' The array grows when the index passes its upper bound. The button is built only once. Later
    ''' calls only set the highlight.
    ''' </summary>
    Private Sub CreateGroupHolder(ByVal index As Integer, Optional ByVal HIGHLIGHT As Boolean = False)
        If IsNothing(RackGroupBut) OrElse index > (UBound(RackGroupBut)) Then
            ReDim Preserve RackGroupBut(index)
        End If

        If IsNothing(RackGroupBut(index)) Then
            RackGroupBut(index) = New but_ListButton
            With RackGroupBut(index)
                Dim GroupName As String = Declarations.ActiveWorkFlow.DeckGroups(index).TaskGroupName

                Dim fontSize As Integer = sn(11)
                ' Longer names get smaller fonts: over 33 characters gives sn(8), over 27 gives
                ' sn(9), over 22 gives sn(10), and anything else gives sn(11).
                If GroupName.Length > 33 Then
                    fontSize = sn(8)
                ElseIf GroupName.Length > 27 Then
                    fontSize = sn(9)
                ElseIf GroupName.Length > 22 Then
                    fontSize = sn(10)
                End If

                .Parent = GroupScroller
                Set_GroupSelButton_New(RackGroupBut(index), GroupColors.GetGroupColor(index))
                .Style = but_ListButton.eStyle.TriTextDeckGroupConfirmation
                .Font = eFont.Font("Arial Narrow", fontSize, FontStyle.Regular)
                .Text = GroupName
                .AuxText = ""
                .Aux2Text = Declarations.ActiveWorkFlow.DeckGroups(index).StrGroupIndex


                .TextAlign = ContentAlignment.MiddleCenter
                Dim totalcount As Integer = 0
                totalcount = Editor.ObjectCount(Declarations.ActiveWorkFlow.DeckGroups(index), DeckData.gWFRacks)
                If Declarations.ActiveWorkFlow.DeckGroups(index).ObjCapped = EnumCapped.Capped Then
                    .Aux2Text &= $" - {totalcount} capped"
                Else
                    .Aux2Text &= $" - {totalcount} selected "
                End If
                ' The index is stored as a string. butSelectGroup_Click converts it back with
                ' CInt.
                .Tag = index.ToString
                .Width = GroupButWidth
                .Top = 0
                .Height = GroupScroller.Height
                .BringToFront()
                AddHandler RackGroupBut(index).ButCLick, AddressOf butSelectGroup_Click
                AddHandler .GestureMove, AddressOf ScrollGroups
                AddHandler .GestureStop, AddressOf ScrollGroupsReleased
            End With
        End If
        If HIGHLIGHT = True Then
            RackGroupBut(index).HLState = True
            RackGroupBut(index).AuxForeColor = Skin_1.Skin.LightWhite
            RackGroupBut(index).ForeColor = Skin_1.Skin.LightestWhite
            RackGroupBut(index).LinkLineShow = True
        Else
            RackGroupBut(index).HLState = False
            RackGroupBut(index).AuxForeColor = Skin_1.Skin.DarkestGray
            RackGroupBut(index).ForeColor = Color.Black
            RackGroupBut(index).LinkLineShow = False
        End If
    End Sub

    ''' <summary>
    ''' Buttons are laid out edge to edge in group order, the first half a spacer from the left. The
    ''' scroller ends at the last button's right edge.
    ''' </summary>
    Private Sub RedrawGroups()
        LastGroupIndex = -1
        For index = 1 To Declarations.ActiveWorkFlow.DeckGroups.Count - 1
            If IsNothing(Declarations.ActiveWorkFlow.DeckGroups(index)) = False Then
                If LastGroupIndex = -1 Then
                    RackGroupBut(index).Left = CInt(GroupButSpacer / 2)
                Else
                    RackGroupBut(index).Left = RackGroupBut(LastGroupIndex).Left + RackGroupBut(LastGroupIndex).Width
                End If
                LastGroupIndex = index
                GroupScroller.Width = RackGroupBut(index).Left + RackGroupBut(index).Width
                If GroupScroller.Width > GroupHolder.Width Then
                    ScrollRightArrow.Enabled = True
                End If
            End If
        Next

        SetGroupArrows()
    End Sub

#End Region

#Region "Scrolling of Panel"

#Region "Tool List Design"

    ''' <summary>
    ''' The count passed is NumberofToolButs + 1 because that field holds the highest index.
    ''' </summary>
    Private Sub ToolScrollGesture(sender As Object, XVal As Single, YVal As Single)
        Dim OffsetAvailable As Boolean = pnlToolScroller.Height > pnlToolScrollHolder.Height
        If OffsetAvailable Then SysTools.DoScrollGesture(sender, NumberofToolButs + 1, numberofVisibleToolButs, pnlToolScroller, pnlToolScrollHolder, ToolUpArrow, ToolDwnArrow, YVal)
    End Sub

    Private Sub ToolScrollreleased(sender As Object, e As MouseEventArgs)
        listTopBut = DoScrollReleasedPanel(ToolButHolder, pnlToolScroller, NumberofToolButs)
        SetToolListArrows(listTopBut, numberofVisibleToolButs, NumberofToolButs)
    End Sub

    Private Sub SetToolListArrows(topbut As Integer, NoOfVisibleButs As Integer, Totalbuts As Integer)
        ' The arrows are hidden when all tools fit in the window.
        If Totalbuts >= NoOfVisibleButs Then
            ToolUpArrow.Visible = True
            ToolDwnArrow.Visible = True
        Else
            ToolUpArrow.Visible = False
            ToolDwnArrow.Visible = False
            Exit Sub
        End If
        If topbut > 0 Then
            ToolUpArrow.Enabled = True
        Else
            ToolUpArrow.Enabled = False
        End If
        ' For example, top 0 with 6 visible and 8 total gives 0 + 5 < 8, so down stays enabled.
        If topbut + (NoOfVisibleButs - 1) < Totalbuts Then
            ToolDwnArrow.Enabled = True
        Else
            ToolDwnArrow.Enabled = False
        End If

    End Sub


    Private Sub ToolDwnArrow_Click(sender As but_IndentedRound, e As EventArgs)
        If (listTopBut + 1) < NumberofToolButs Then
            listTopBut += 1

            ' The list moves one row, so that row's top lines up with the top of the window.
            pnlToolScroller.Top = -1 * ToolButHolder(listTopBut).Top
            pnlToolScroller.Update()
        End If
        SetToolListArrows(listTopBut, numberofVisibleToolButs, NumberofToolButs)
    End Sub

    Private Sub ToolUpArrow_Click(sender As but_IndentedRound, e As EventArgs)
        If (listTopBut - 1) >= 0 Then
            listTopBut -= 1

            pnlToolScroller.Top = -1 * ToolButHolder(listTopBut).Top
            pnlToolScroller.Update()
        End If
        SetToolListArrows(listTopBut, numberofVisibleToolButs, NumberofToolButs)
    End Sub


#End Region

#Region "Group Scroll Design"
    Private Sub ScrollGesture(sender As Object, XVal As Single, YVal As Single)
        If pnlGroupInfo.Height > pnlGroupInfoBorder.Height Then DoScrollGesture(sender, pnlGroupInfo, pnlGroupInfoHolder, UpInfoArrow, DwnInfoArrow, YVal)
    End Sub


    ''' <summary>
    ''' The offset is clamped between 0 and -(panel height - holder height). For example, with a
    ''' panel of 300, a holder of 100, Top -150 and Val -80: |-230| + 100 = 330 ≥ 300, so Top
    ''' becomes -200. The arrow arguments are not read.
    ''' </summary>
    Public Sub DoScrollGesture(sender As Object, ByRef scrollPanel As pnl_SimplePanel, ByRef scrollpanelHolder As pnl_SimplePanel, ByRef UpArrow As but_IndentedRound, ByRef dwnArrow As but_IndentedRound, Val As Single)
        'clculate the offset
        Dim offset As Integer
        If scrollPanel.Top + Val > 0 Then
            offset = 0
        ElseIf (Math.Abs(scrollPanel.Top + Val) + scrollpanelHolder.Height) < scrollPanel.Height Then
            offset = scrollPanel.Top + Val
        Else
            offset = -1 * (scrollPanel.Height - scrollpanelHolder.Height)
        End If
        'move divider if move avilable
        If offset <> scrollPanel.Top Then
            scrollPanel.Top = offset
            scrollPanel.Update()
        End If
    End Sub

    ''' <summary>
    ''' The tab strip scrolls only while no group is selected.
    ''' </summary>
    Private Sub ScrollGroups(sender As Object, XVal As Single, YVal As Single)

        If SelectedViewGroup < 1 Then
            If GroupScroller.Width > GroupHolder.Width Then

                Dim offset As Integer
                ' This is the same clamp as DoScrollGesture, applied horizontally. Left never goes
                ' above 0 or below -(scroller width - holder width).
                If GroupScroller.Left + XVal > 0 Then
                    offset = 0
                ElseIf (Math.Abs(GroupScroller.Left + XVal) + GroupHolder.Width) < GroupScroller.Width Then
                    offset = GroupScroller.Left + XVal
                Else
                    'maximum scroll reached
                    offset = -1 * (GroupScroller.Width - GroupHolder.Width)
                End If
                If offset <> GroupScroller.Left Then
                    GroupScroller.Left = offset
                    GroupScroller.Refresh()
                End If
            End If
            SetGroupArrows()

        End If
    End Sub

    Private Sub ScrollGroupsReleased(ByVal sender As Object, ByVal e As MouseEventArgs)

        If SelectedViewGroup < 1 Then GroupScrollreleased()
    End Sub

    ''' <summary>
    ''' This does nothing while a group is selected, so the strip cannot move away from the selected
    ''' tab.
    ''' </summary>
    Private Sub GroupScrollreleased()
        If SelectedViewGroup < 1 Then
            For index = 1 To Declarations.ActiveWorkFlow.DeckGroups.Count - 1
                If Not IsNothing(RackGroupBut(index)) Then
                    ' This snaps to the first button whose centre lies right of the visible left
                    ' edge, less half a spacer. For example, with Left = -130, a width of 100 and
                    ' a spacer of 4, the button at 100 (centre 150 > 128) is chosen and the
                    ' scroller moves to show it from 98.
                    If (RackGroupBut(index).Left + (RackGroupBut(index).Width / 2)) > (-1 * GroupScroller.Left) - (GroupButSpacer / 2) Then
                        DoGestureStop_H(GroupScroller, RackGroupBut(index).Left - (GroupButSpacer / 2))
                        GroupScroller.Refresh()
                        Exit Sub
                    End If
                End If
            Next
            SetGroupArrows()
        End If
    End Sub

    Private Sub ScrollLeftArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim offset As Integer
            offset = GroupScroller.Left
            If GroupScroller.Width > GroupHolder.Width Then

                ' The strip moves left by one button width, clamped so Left never becomes
                ' positive.
                If GroupScroller.Left + GroupButWidth > 0 Then
                    offset = 0
                Else
                    offset = GroupScroller.Left + GroupButWidth
                End If
                If offset <> GroupScroller.Left Then
                    GroupScroller.Left = offset
                    GroupScroller.Update()
                End If
                GroupScrollreleased()
                SetGroupArrows()
            End If
        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    Private Sub ScrollRightArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim offset As Integer
            offset = GroupScroller.Left
            If GroupScroller.Width > GroupHolder.Width Then
                ' The strip moves right only if a full button width still lies beyond the visible
                ' area, with sn(5) of slack. Otherwise the snap below adjusts the position.
                If Math.Abs(GroupScroller.Left) + GroupHolder.Width + GroupButWidth < (GroupScroller.Width + sn(5)) Then
                    offset = GroupScroller.Left - GroupButWidth
                End If
                If offset <> GroupScroller.Left Then
                    GroupScroller.Left = offset
                    GroupScroller.Update()
                End If
                GroupScrollreleased()
                SetGroupArrows()
            End If
        Catch ex As Exception
            WriteDebugError(ex)
        End Try
    End Sub

    Private Sub UPArrow_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs)
        ' This scrolls up in steps of sn(19), clamped so the text's top never moves below the
        ' panel top.
        If pnlGroupInfo.Top + sn(19) >= 0 Then
            pnlGroupInfo.Top = 0
        Else
            pnlGroupInfo.Top += sn(19)
        End If
        pnlGroupInfoScrollHolder.Update()
    End Sub

    Private Sub DWNArrow_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs)
        ' This moves down only while the text's bottom would stay at or below the border height
        ' less sn(5).
        If pnlGroupInfo.Height + pnlGroupInfo.Top - sn(19) >= pnlGroupInfoBorder.Height - sn(5) Then
            pnlGroupInfo.Top -= sn(19)
        End If
        pnlGroupInfoScrollHolder.Update()
    End Sub

    Private Sub ScrollMouse(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        If IsNothing(pnlGroupInfo) Or IsNothing(pnlGroupInfoBorder) Then Exit Sub
        ' One wheel notch (Delta 120) moves the info text 60 pixels. A positive delta raises Top,
        ' which shows earlier text.
        Dim change As Integer = e.Delta / 2
        If pnlGroupInfo.Height > pnlGroupInfoBorder.Height Then DoScrollGesture(sender, pnlGroupInfo, pnlGroupInfoHolder, UpInfoArrow, DwnInfoArrow, change)
    End Sub

    Private Sub SetGroupArrows()
        If SelectedViewGroup < 1 Then
            ' Both tests allow 5 pixels of slack, so small snap offsets do not leave an arrow
            ' enabled.
            If GroupScroller.Left < -5 Then
                ScrollLeftArrow.Enabled = True
            Else
                ScrollLeftArrow.Enabled = False
            End If
            If Math.Abs(GroupScroller.Left) + GroupHolder.Width < (GroupScroller.Width - 5) Then
                ScrollRightArrow.Enabled = True
            Else
                ScrollRightArrow.Enabled = False
            End If
        Else
            ScrollLeftArrow.Enabled = False
            ScrollRightArrow.Enabled = False
        End If
    End Sub


#End Region

#End Region

    ''' <summary>
    ''' Colours are worked out again only when the absolute group number changes, and object
    ''' numbering restarts at 1 for each run. Group 0 marks an empty position, which is hidden.
    ''' </summary>
    Private Sub PaintRange(ByVal startRack As Integer, ByVal endRack As Integer)
        Dim curRack As Integer
        Dim curPos As Integer
        Dim curObj As Integer
        Dim viewSection As Integer = 1
        Dim multi As Boolean = True
        Dim prev_tube_colour As Color, tube_colour As Color = Color.Black
        Dim tube_gradient_brighter As Color, tube_gradient_dimmer As Color
        Dim tube_inc_B As Integer = 30
        Dim tube_inc_L As Integer = 70

        Dim Info As New ObjectData
        Dim LS As Boolean = False
        Dim GroupIndex As Integer = 0

        Dim group_Color As Color

        For curRack = startRack To endRack
            If IsNothing(DeckData.gWFRacks(curRack)) = False Then
                For curPos = 0 To DeckData.gWFRacks(curRack).MaxObjects
                    If Math.Abs(DeckData.gWFRacks(curRack).Objects(curPos).GroupNo) <> Math.Abs(GroupIndex) Then
                        curObj = 1
                        group_Color = GroupColors.GetGroupColor(Math.Abs(DeckData.gWFRacks(curRack).Objects(curPos).GroupNo))


                        If DeckData.gWFRacks(curRack).RackClass.MatSegments.Contains("L") Then
                            LS = True
                        End If

                        tube_gradient_dimmer = GroupColors.DimTheColor(group_Color, tube_inc_L)
                        tube_gradient_brighter = GroupColors.DimTheColor(group_Color, tube_inc_B)

                    End If
                    GroupIndex = DeckData.gWFRacks(curRack).Objects(curPos).GroupNo

                    tube_colour = group_Color
                    If LS = True Then
                        If CInt(DeckData.gWFRacks(curRack).Objects(curPos).Section) > 1 Then

                            ' In racks with an "L" segment, objects in sections above 1 are drawn
                            ' dimmer.
                            tube_colour = GroupColors.DimTheColor(tube_colour, 80)
                            tube_gradient_dimmer = GroupColors.DimTheColor(tube_colour, tube_inc_L)
                            tube_gradient_brighter = GroupColors.DimTheColor(tube_colour, tube_inc_B)

                        Else
                            GraphicObject(curRack)(curPos).BringToFront()
                        End If


                    End If
                    On Error Resume Next
                    If GroupIndex = 0 Then
                        Info.ObjPos = curPos
                        Info.ObjNo = ""
                        Info.GroupIndex = GroupIndex
                        GraphicObject(curRack)(curPos).Tag = Info
                        GraphicObject(curRack)(curPos).Visible = False
                    Else
                        GraphicObject(curRack)(curPos).ForeColor = Color.Black
                        GraphicObject(curRack)(curPos).BorderFillBlend = New DaltaraControlClass(New Color() {tube_gradient_brighter, tube_gradient_brighter}, {0.0F, 1.0F})
                        GraphicObject(curRack)(curPos).BorderWidth = 1

                        GraphicObject(curRack)(curPos).ColorFillSolid = tube_gradient_dimmer

                        Info.ObjPos = curPos
                        Info.ObjNo = curObj
                        Info.objTag = DeckData.gWFRacks(curRack).Objects(curPos).TubeTag
                        Info.GroupIndex = GroupIndex
                        GraphicObject(curRack)(curPos).Tag = Info
                        curObj += 1
                        GraphicObject(curRack)(curPos).Text = Info.objTag
                        GraphicObject(curRack)(curPos).Visible = True
                    End If
                Next
            End If
        Next
        Deck.Update()
        Info = Nothing

    End Sub

#Region "Rack description and funtions"

    Private Sub RackSelected_click(sender As Object, e As EventArgs)

        If noteholder.Visible = False Then
            noteholder.Visible = True
            GenTimer.Interval = 10000
            GenTimer.Enabled = True
        Else
            noteholder.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The selection is made by button text, so it depends on the labels set in
    ''' DrawTubeNumberingButs.
    ''' </summary>
    Private Sub TubeNumbering_click(sender As but_Button, e As EventArgs)

        sender.Update()
        Select Case sender.Text
            Case "Rack Pos."
                SetTubeNumbering(Obj_Numbering.ObjPos, SelectedViewGroup)
            Case "Tube No."
                SetTubeNumbering(Obj_Numbering.ObjNo, SelectedViewGroup)
        End Select

    End Sub
    Private Sub RackUsed_click(sender As Object, e As EventArgs)
        If noteholder.Visible = False Then
            noteholder.Visible = True
            GenTimer.Interval = 10000
            GenTimer.Enabled = True
        Else
            noteholder.Visible = False
        End If
    End Sub

    Public Sub RackSelect_Click(sender As Object, e As EventArgs)
        Dim Desc As String = ""
        Dim RackPos As Integer = -1
        ' The sender is either a tube, whose parent panel's Tag holds the rack index, or a rack
        ' panel, whose own Tag holds it.
        If sender.GetType Is GetType(but_TubeButton) Then
            RackPos = CInt(CType(sender, but_TubeButton).Parent.Tag)
        ElseIf sender.GetType Is GetType(pnl_SimplePanel) Then
            If IsNothing(CType(sender, pnl_SimplePanel).Tag) Then Exit Sub
            RackPos = CInt(CType(sender, pnl_SimplePanel).Tag)
        End If

        HideToolPic()

        ' Clicking the rack already described closes its description. Clicking another rack closes
        ' the old one and opens the new one.
        If (RackDescActive <> -1) And (RackPos = RackDescActive) Then
            ShowDesc(RackDescActive, False)
            RackDescActive = -1
        Else
            If RackDescActive <> -1 Then ShowDesc(RackDescActive, False)
            RackDescActive = RackPos
            ShowDesc(RackDescActive, True)
        End If
    End Sub

    Public Sub AccSelect_Click(sender As Object, e As EventArgs)
        Dim Desc As String = ""
        Dim accPos As Integer = -1
        If sender.GetType Is GetType(but_TubeButton) Then
            accPos = CInt(CType(sender, but_TubeButton).Parent.Tag)
        ElseIf sender.GetType Is GetType(pnl_SimplePanel) Then
            accPos = CInt(CType(sender, pnl_SimplePanel).Tag)
        End If

        HideToolPic()

        ' This follows the same toggle rule as RackSelect_Click, for accessory positions 16-22.
        If RackDescActive <> -1 And accPos = RackDescActive Then
            ShowDesc(RackDescActive, False)
            RackDescActive = -1
        Else
            If RackDescActive <> -1 Then ShowDesc(RackDescActive, False)
            RackDescActive = accPos
            ShowDesc(RackDescActive, True)
        End If

    End Sub

    ''' <summary>
    ''' An index of -1 means the description now shown, and nothing happens if none is shown. Only
    ''' bays 0-15 have deck cells to colour, so accessories skip that step.
    ''' </summary>
    Private Sub ShowDesc(index As Integer, Optional status As Boolean = False)

        If index = -1 Then
            If RackDescActive = -1 Then Exit Sub
            index = RackDescActive
        End If
        If status = False Then

            ' On close, each bay the rack spans gets its colour back: sea green over a vortex
            ' mixer, otherwise transparent.
            If index <= 15 Then
                Dim vmFound As Color = Color.Transparent
                If VortexMixer.IsInstalledAtBay(index) Then vmFound = Color.LightSeaGreen
                For i = index To index + DeckData.gWFRacks(index).RackClass.MatSpan - 1
                    Pos(i).ColorFillSolid = vmFound
                Next
            End If

            GenTimer.Enabled = False
            lblDesc.Visible = False
            lblDesc.Tag = index
            ' The handler is added on show and removed on hide. Every show must be paired with a
            ' hide so the label never holds two subscriptions.
            RemoveHandler lblDesc.MouseUp, AddressOf RackSelect_Click
            GroupDisplayHolder.Visible = True

            If SelectedViewGroup > -1 Then pnlGroupInfoHolder.Visible = True
        Else
            Dim info As String = gWFRacks(index).RackClass.Name & vbCrLf & gWFRacks(index).RackClass.Description
            ' In the rack class description, "|" marks a line break.
            info = Replace(info, "|", vbCrLf)

            If index <= 15 Then
                If VortexMixer.IsInstalledAtBay(index) Then info &= vbCrLf & vbCrLf & " A Vortex Mixer is installed under this rack"
                For i = index To index + DeckData.gWFRacks(index).RackClass.MatSpan - 1
                    Pos(i).ColorFillSolid = Color.RoyalBlue
                Next
            End If


            lblDesc.Text = info
            lblDesc.Visible = True
            lblDesc.Height = SysTools.GetTextHeight(info, lblDesc, lblDesc.Font) + SysTools.sn(10)
            lblDesc.BringToFront()
            ' The description closes by itself after 15 s through GenTimer_Tick.
            GenTimer.Interval = 15000


            GenTimer.Enabled = True

            ' lblDesc covers the same area as the group strip, so the strip and the group info are
            ' hidden while a description is shown.
            GroupDisplayHolder.Visible = False
            AddHandler lblDesc.MouseUp, AddressOf RackSelect_Click
            If SelectedViewGroup > -1 Then pnlGroupInfoHolder.Visible = False
        End If
    End Sub

    Public Sub AddHandlers(rackindex As Integer, tubeindex As Integer) Implements Common.Interfaces_C.iDS.AddHandlers
        AddHandler GraphicObject(rackindex)(tubeindex).ButCLick, AddressOf RackSelect_Click
    End Sub


#End Region

#Region "Select View"

    Private Sub SetTubeNumbering(ByVal NumberStyle As Obj_Numbering, ByVal group As Integer)

        Dim startRack As Integer = Declarations.ActiveWorkFlow.DeckGroups(group).StartRack
        Dim endRack As Integer = Declarations.ActiveWorkFlow.DeckGroups(group).EndRack

        Select Case NumberStyle
            Case Obj_Numbering.ObjNo
                pnlBut.Visible = True
                pnlBut.BringToFront()

                Declarations.PrevObjNumbering = ViewTubeNumbering
                ViewTubeNumbering = NumberStyle

                ButFunc(ViewButs.TubePos).HLState = False
                ButFunc(ViewButs.TubeNo).HLState = True
            Case Obj_Numbering.ObjPos
                pnlBut.Visible = True
                pnlBut.BringToFront()

                PrevViewTubeNumbering = ViewTubeNumbering

                ViewTubeNumbering = NumberStyle

                ButFunc(ViewButs.TubeNo).HLState = False
                ButFunc(ViewButs.TubePos).HLState = True
            Case Obj_Numbering.None
                pnlBut.Visible = False
                pnlBut.BringToFront()
        End Select
    End Sub

    Private Sub ShowTubeGroup(ByVal HideGroupIndex As Integer, ByVal SelectedIndex As Integer)
        Dim RackIndex As Integer
        Dim PosIndex As Integer
        Dim SectionCount As Integer

        ' The deck is hidden while many tube controls change visibility and shown again at the
        ' end.
        Deck.Visible = False

        If HideGroupIndex > 0 Then
            RackIndex = Declarations.ActiveWorkFlow.DeckGroups(HideGroupIndex).StartRack
            PosIndex = Declarations.ActiveWorkFlow.DeckGroups(HideGroupIndex).StartPos - 1
            ' This walks from StartPos in StartRack to EndPos in EndRack. Past MaxObjects it moves
            ' to the next rack. It stops early if that rack lies beyond EndRack.
            Do
                PosIndex += 1
                If PosIndex > DeckData.gWFRacks(RackIndex).MaxObjects Then
                    RackIndex = DeckDisplay.GetNextRackIndex(RackIndex)
                    If RackIndex > Declarations.ActiveWorkFlow.DeckGroups(HideGroupIndex).EndRack Then
                        Exit Do
                    Else
                        PosIndex = 0
                    End If
                Else
                    GraphicObject(RackIndex)(PosIndex).Visible = False
                End If
            Loop Until RackIndex = Declarations.ActiveWorkFlow.DeckGroups(HideGroupIndex).EndRack And PosIndex = Declarations.ActiveWorkFlow.DeckGroups(HideGroupIndex).EndPos
        End If

        SectionCount = 1

        If SelectedIndex > 0 Then

            RackIndex = Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).StartRack
            PosIndex = Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).StartPos - 1

            Do
                PosIndex += 1
                If PosIndex > DeckData.gWFRacks(RackIndex).MaxObjects Then
                    RackIndex = DeckDisplay.GetNextRackIndex(RackIndex)
                    If RackIndex > Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).EndRack Then
                        Exit Do
                    Else
                        SectionCount += 1
                        PosIndex = 0
                    End If
                Else
                    GraphicObject(RackIndex)(PosIndex).Visible = True
                End If
            Loop Until RackIndex = Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).EndRack And PosIndex = Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).EndPos
            prevTubeGroupViewed = SelectedIndex

            ' The numbering buttons are shown only when the group covers more than one rack or
            ' does not start at position 0.
            If SectionCount > 1 Or Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).StartPos <> 0 Then
                pnlBut.Visible = True
                pnlBut.BringToFront()

            Else
                pnlBut.Visible = False
            End If
        End If

        Deck.Visible = True

    End Sub


    Private Sub ShowTubeGroup_X(ByVal HideGroupIndex As Integer, ByVal SelectedIndex As Integer)
        Dim RackIndex As Integer
        Dim PosIndex As Integer
        Dim SectionCount As Integer

        Deck.Visible = False

        If HideGroupIndex > 0 Then
            RackIndex = Declarations.ActiveWorkFlow.DeckGroups(HideGroupIndex).StartRack
            PosIndex = Declarations.ActiveWorkFlow.DeckGroups(HideGroupIndex).StartPos - 1
            ' This walk is the same as in ShowTubeGroup, but it recolours the tubes instead of
            ' hiding or showing them.
            Do
                PosIndex += 1
                If PosIndex > DeckData.gWFRacks(RackIndex).MaxObjects Then
                    RackIndex = DeckDisplay.GetNextRackIndex(RackIndex)
                    If RackIndex > Declarations.ActiveWorkFlow.DeckGroups(HideGroupIndex).EndRack Then
                        Exit Do
                    Else
                        PosIndex = 0
                    End If
                Else
                    Dim group_gradient_dimmer = GroupColors.DimTheColor(GroupColors.GetGroupColor(HideGroupIndex), 70)
                    Dim group_gradient_brighter = GroupColors.DimTheColor(GroupColors.GetGroupColor(HideGroupIndex), 40)

                    GraphicObject(RackIndex)(PosIndex).BorderFillBlend = New DaltaraControlClass(New Color() {group_gradient_dimmer, group_gradient_dimmer}, {0.0F, 1.0F})
                    GraphicObject(RackIndex)(PosIndex).BorderWidth = 1
                    GraphicObject(RackIndex)(PosIndex).ColorFillSolid = GroupColors.DimTheColor(GroupColors.GetGroupColor(HideGroupIndex), 30)
                End If
            Loop Until RackIndex = Declarations.ActiveWorkFlow.DeckGroups(HideGroupIndex).EndRack And PosIndex = Declarations.ActiveWorkFlow.DeckGroups(HideGroupIndex).EndPos
        End If

        SectionCount = 1

        If SelectedIndex > 0 Then

            RackIndex = Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).StartRack
            PosIndex = Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).StartPos - 1

            Do
                PosIndex += 1
                If PosIndex > DeckData.gWFRacks(RackIndex).MaxObjects Then
                    RackIndex = DeckDisplay.GetNextRackIndex(RackIndex)
                    If RackIndex > Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).EndRack Then
                        Exit Do
                    Else
                        SectionCount += 1
                        PosIndex = 0
                    End If
                Else
                    Dim group_color = GroupColors.GetGroupColor(SelectedIndex)
                    GraphicObject(RackIndex)(PosIndex).BorderFillBlend = New DaltaraControlClass(New Color() {group_color, group_color}, {0.0F, 1.0F})
                    GraphicObject(RackIndex)(PosIndex).BorderWidth = 1
                    GraphicObject(RackIndex)(PosIndex).ColorFillSolid = group_color
                End If
            Loop Until RackIndex = Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).EndRack And PosIndex = Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).EndPos
            prevTubeGroupViewed = SelectedIndex

            If SectionCount > 1 Or (Declarations.ActiveWorkFlow.DeckGroups(SelectedIndex).StartPos <> 0) Then
                pnlBut.Visible = True
                pnlBut.BringToFront()

            Else
                pnlBut.Visible = False
            End If
        End If

        Deck.Visible = True

    End Sub


    Private Sub CreateRackCopy(ByVal StartRack As Integer, Optional ByVal EndRack As Integer = 0)
        ' An EndRack of 0 means a single rack. Each rack in the range is replaced by its Clone.
        If EndRack = 0 Then EndRack = StartRack
        For Count As Integer = StartRack To EndRack
            DeckData.gWFRacks(Count) = DeckData.gWFRacks(Count).Clone
        Next
    End Sub

#End Region

#Region "Group selection"

    ''' <summary>
    ''' Clicking the selected tab clears the selection. Clicking another tab unhighlights the old
    ''' one and shows the new one's details.
    ''' </summary>
    Private Sub butSelectGroup_Click(sender As but_ListButton, e As EventArgs)

        HideToolPic()
        If CInt(sender.Tag) <> SelectedViewGroup Then
            If SelectedViewGroup <> -1 Then
                HLTubeGroup(SelectedViewGroup, False)
                pnlGroupInfoHolder.Visible = False
                pnlGroupInfo.Text = ""
                SetTubeNumbering(Obj_Numbering.None, SelectedViewGroup)
            End If
            prevTubeGroupViewed = SelectedViewGroup
            SelectedViewGroup = CInt(sender.Tag)
            HLTubeGroup(SelectedViewGroup, True)
            ShowGroupInformation()
        Else
            HLTubeGroup(SelectedViewGroup, False)
            SetTubeNumbering(Obj_Numbering.None, SelectedViewGroup)
            SelectedViewGroup = -1

            pnlGroupInfo.Text = ""

            pnlGroupInfoHolder.Visible = False
            pnlBut.Visible = False

        End If
    End Sub

    Private Sub ShowGroupInformation()
        Dim greyTextHeight As Integer
        Dim blackTextHeight As Integer

        ' The info panels are built on first use, not at load.
        If IsNothing(pnlGroupInfoHolder) Then DrawGroupInfoPanels()

        pnlGroupInfo.Text = String.Empty
        pnlGroupInfo.AuxText = String.Empty

        greyTextHeight = 0 : blackTextHeight = 0

        ' In VB string comparison Nothing equals "", so "> String.Empty" is true only for
        ' non-empty text.
        If Declarations.ActiveWorkFlow.DeckGroups(SelectedViewGroup).Description > String.Empty Then
            pnlGroupInfo.Text = Declarations.ActiveWorkFlow.DeckGroups(SelectedViewGroup).Description
        End If

        For Ind = 1 To DeckGroupWhereUsed(SelectedViewGroup).Count - 1
            If DeckGroupWhereUsed(SelectedViewGroup)(Ind) > String.Empty Then
                pnlGroupInfo.AuxText &= DeckGroupWhereUsed(SelectedViewGroup)(Ind) & vbCrLf
            End If
        Next

        If pnlGroupInfo.Text > String.Empty Then
            blackTextHeight = SysTools.GetTextHeight(pnlGroupInfo.Text, pnlGroupInfo, pnlGroupInfo.Font) + sn(10)
        Else
            blackTextHeight = 0
        End If
        If pnlGroupInfo.AuxText > String.Empty Then
            greyTextHeight = SysTools.GetTextHeight(pnlGroupInfo.AuxText, pnlGroupInfo, pnlGroupInfo.AuxFont) + sn(13)
        Else
            greyTextHeight = 0
        End If

        ' The height is the description block (+sn(10)) plus the usage block (+sn(13)), with a
        ' floor of sn(30).
        pnlGroupInfo.Height = blackTextHeight + greyTextHeight
        pnlGroupInfo.Corners.All = sn(10)
        pnlGroupInfo.Top = 0

        If pnlGroupInfo.Height < sn(30) Then
            pnlGroupInfo.Height = sn(30)
        End If

        If greyTextHeight > 0 Then
            ' The usage text gets its share of the height. For example, 40 for the description and
            ' 60 for usage gives a height of 100 and AuxSpacePercent 60.
            pnlGroupInfo.AuxSpacePercent = (greyTextHeight / pnlGroupInfo.Height) * 100
        End If

        pnlGroupInfoBorder.Height = pnlGroupInfo.Height + (pnlGroupInfo.Top * 2)
        ' The border is capped at the holder height. The scroll arrows are shown only when that
        ' cap cuts the text.
        If pnlGroupInfoBorder.Height > pnlGroupInfoHolder.Height Then
            pnlGroupInfoBorder.Height = pnlGroupInfoHolder.Height
            UpInfoArrow.Visible = True
            DwnInfoArrow.Visible = True
        Else
            UpInfoArrow.Visible = False
            DwnInfoArrow.Visible = False
        End If
        pnlGroupInfoScrollHolder.Height = pnlGroupInfoBorder.Height - (pnlGroupInfoScrollHolder.Top * 2)

        pnlGroupInfoBorder.BorderFillBlend = New DaltaraControlClass(New Color() {GroupColors.GetGroupColor(SelectedViewGroup), GroupColors.GetGroupColor(SelectedViewGroup)}, {0.0F, 1.0F})
        pnlGroupInfoHolder.Visible = True

        ' The hint line is hidden when the info panel would reach down over it.
        If pnlGroupInfoBorder.Height > (pnlGroupInfoHolder.Height - Msg.Height) Then
            Msg.Visible = False
        Else
            Msg.Visible = True
        End If

    End Sub

    Private Sub HLTubeGroup(ByVal Index As Integer, ByVal Status As Boolean)
        If Status = True Then
            RackGroupBut(Index).HLState = True
            RackGroupBut(Index).BorderShow = False
            RackGroupBut(Index).AuxForeColor = Skin_1.Skin.LightWhite
            RackGroupBut(Index).ForeColor = Skin_1.Skin.LightestWhite
            RackGroupBut(Index).LinkLineShow = True
        Else
            RackGroupBut(Index).HLState = False
            RackGroupBut(Index).BorderShow = True
            RackGroupBut(Index).AuxForeColor = Skin_1.Skin.DarkestGray
            RackGroupBut(Index).ForeColor = Color.Black
            RackGroupBut(Index).LinkLineShow = False
        End If
    End Sub

#End Region

    Private Sub Deck_View_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        Finalize()
    End Sub

    Private Sub Deck_View_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Visible = True Then SetPos(Me)
    End Sub


    ''' <summary>
    ''' This closes the active rack description when its display time ends, and the timer runs only
    ''' once.
    ''' </summary>
    Private Sub GenTimer_Tick(sender As Object, e As EventArgs) Handles GenTimer.Tick
        ShowDesc(RackDescActive, False)
        RackDescActive = -1
        GenTimer.Enabled = False
    End Sub

    Private Sub Workflow_Editor_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Graphics_Interpreter.Active_Form = Me
        HeaderPanel_new.Show()
    End Sub

    Private Sub Editor_Workflow_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        HeaderPanel_new.Hide()

    End Sub

    Private Sub Deck_Confirm_EnabledChanged(sender As Object, e As EventArgs) Handles Me.EnabledChanged

    End Sub

    ''' <summary>
    ''' The settings handler must be removed before the form goes away. The header controls are
    ''' disposed only when Header was assigned.
    ''' </summary>
    Private Sub Deck_Confirm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        RemoveHandler Editor_Settings.SettingsChanged, AddressOf OnSettingsChanged

        If IsNothing(Header) = False Then

            Header.Dispose()
            Header = Nothing
            but_help.Dispose()
            but_help = Nothing
            but_bat.Dispose()
            but_bat = Nothing
            BatteryMeter.Dispose()
            BatteryMeter = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The form is shown and faded in before the blocking dialogs below, so they appear over it.
    ''' </summary>
    Private Sub Deck_Confirm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Show()
        SysTools.SetPos(Me)
        Me.BringToFront()


        Transition.fade_in(Me, 3)

        Try
            If showWarning = True Then
                ' The warning panel is created hidden in ShowTheWarning and only becomes visible
                ' here, after the form is shown.
                pnlWarn.Visible = True
                butOk.Enabled = True
                Me.Refresh()
            End If
        Catch
        End Try

        Me.Focus()

        If TaskData.ToolLoad.ChangeRequired = True Then
            Dim heading As String
            heading = "Some tools selected in the workflow do not exist or are not registered on this system"
            Dim message As String = System.Environment.NewLine & "Use the Workflow editor to manually edit these tools"

            If TaskData.ToolLoad.AllToolsFound = True Then
                heading &= System.Environment.NewLine & "These tools were all successfully converted to Generic Tools"
                FrmDialog.DisplayMessage(heading, "OK", Me, message, -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                FrmDialog.ShowDialog(Me)
            Else
                heading &= System.Environment.NewLine & "Some of these tools could not be converted to Generic Tools" & System.Environment.NewLine & "Workflow cannot be Run"
                FrmDialog.DisplayMessage(heading, "OK", Me, message, -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                FrmDialog.ShowDialog(Me)
                ' This returns before ConfirmTimer is started, so the confirm button never slides
                ' into view and Back is the only way out. The email check and the
                ' accessories-scanned flag are also skipped.
                Exit Sub
            End If

        End If

        'Check whether prompt email will be sent
        For Each taskGroup As wfTaskGroup In Declarations.ActiveWorkFlow.TaskGroups
            For Each task As Tasks.Common.wfTaskBase In taskGroup.Tasks
                If task.BaseName = "Prompt" Then
                    ' Abort closes and disposes the form. The reply is read from
                    ' Common.Msg.dialogReply.
                    If (task.Variables.Contains("PromptEmail") AndAlso task.Variables("PromptEmail").Value > String.Empty) Then
                        FrmDialog.DisplayMessage("Internet connection has not been detected so the email prompt may not be sent", "Abort|OK", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                        FrmDialog.ShowDialog(Me)

                        If Common.Msg.dialogReply <> DialogResult.OK Then
                            Me.Close()
                            Me.Dispose()
                            Exit Sub
                        End If
                    End If

                End If
            Next
        Next

        AccData.AccessoriesScanned = True

        Try
            If showWarning = True Then
                ' This replaces the designer's 2000 ms, so the confirm button starts sliding in
                ' half a second after load. The timer handler switches it off after one run.
                ConfirmTimer.Interval = 500
                ConfirmTimer.Enabled = True
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The back arrow in the header records the button text in the audit entry. After the form is
    ''' disposed, it sets the main back button's label.
    ''' </summary>
    Public Sub Back_Click(sender As but_IndentedRound, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.WorkflowDeckBack.ToString, New Object() {sender.Text})
        Common.Msg.dialogReply = DialogResult.Cancel
        Me.Hide()
        Me.Close()
        Me.Dispose()
        Main.but_back_new.AuxText = "Exit"
    End Sub

    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New

    End Sub

    Private Sub Deck_Confirm_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Visible = True Then SetPos(Me)
    End Sub

    ''' <summary>
    ''' This runs once: the slide-in happens and the timer is switched off.
    ''' </summary>
    Private Sub ConfirmTimer_Tick(sender As Object, e As EventArgs) Handles ConfirmTimer.Tick
        ShowConfirm()
        ConfirmTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' This ends the flash started in ShowHeader and runs only once.
    ''' </summary>
    Private Sub FlashTimer_Tick(sender As Object, e As EventArgs) Handles FlashTimer.Tick
        Button_Flash.FlashText(pnlToolListHolder, 0, Color.Yellow, Nothing, True)
        FlashTimer.Stop()
        FlashTimer.Enabled = False

    End Sub

End Class
