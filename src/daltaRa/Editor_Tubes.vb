Option Explicit On

Imports daltaRa.Common
Imports daltaRa.Common.Events_C
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.BusinessLayer
Imports daltaRa.Tasks.Common
Imports daltaRa.ApplicationLayer
Imports daltaRa.Database
Imports daltaRa.Sampler
Imports daltaRa.Data

Partial Public Class Editor_Tubes
    Inherits System.Windows.Forms.Form
    Implements iDS, Interfaces_VB.iFormDisplay_New

#Region "deRef Old --------------------------------------"

    Private cartridgeSelector As CartridgeTypeSelector
    Private MyParent As Object
#End Region

#Region " Panels and Toolstrips ------------------------------------------------------------"

    '------------------------------------------
    Private Deckframe As pnl_SimplePanel
    Private pnlButSellAll As pnl_SimplePanel
    Private pnl_set As pnl_SimplePanel
    Private pnlPortMsg As pnl_SimplePanel
    Private pnlBut_Zoom As pnl_SimplePanel
    Private pnl_FuncButtons As pnl_SimplePanel
    Private pnlBut_Barcode As pnl_SimplePanel
    Private pnlBut_Capped As pnl_SimplePanel
    Private pnlBut_EnableVolumeValidation As pnl_SimplePanel
    Private pnl_VolSelect As pnl_SimplePanel
    Private btnTubeType As but_ListButton

    '------------------------------------------
    Private isPorts As Boolean

    '------------------------------------------
#End Region

#Region " Functions ------------------------------------------------------------"
    ''' <summary>
    ''' Builds the editor's side, bottom and zoom controls. Each panel is created only on the first
    ''' call, but visibility, enabled state and highlight state are refreshed on every call.
    ''' Deckframe must already be laid out, and both but_func and ButFunc must hold at least 19
    ''' entries.
    ''' </summary>
    Private Sub DrawFunctionButtons()
        Dim MyPorts As Boolean = False
        Try

            ' 0.8 cm in device pixels. It is the base height for the bottom strips and the zoom
            ' strip width.
            Dim y As Integer = sn(0.8 * DotsPer_CM_Y)

            'variables
            Dim RackClass As DbRackClass
            Dim obj As Object, ls As Object
            Dim flg As Boolean


            '----------------------------------------
            'function buttons
            If IsNothing(pnl_FuncButtons) Then pnl_FuncButtons = New pnl_SimplePanel
            With pnl_FuncButtons

                .Parent = Me

                Set_SimplePanel_New(pnl_FuncButtons)

                .Top = Deckframe.Top - sn(20)
                .Left = Deckframe.Left + Deckframe.Width + sn(20)
                .Width = Skin.Background.FramePos_right - .Left - sn(15)
                ' Caps the side panel at 340 while keeping it sn(15) from the right frame edge.
                ' For example, with FramePos_right 1200, Left 700 and sn(15) = 15, the width 485
                ' becomes 340 and Left becomes 845.
                If .Width > 340 Then
                    .Width = 340
                    .Left = Skin.Background.FramePos_right - .Width - sn(15)
                End If
                .Height = Skin.Background.FramePos_bottom - .Top - sn(10)
                .BringToFront()
            End With

            If IsNothing(pnl_set) Then
                pnl_set = New pnl_SimplePanel
                With pnl_set

                    .Parent = Me

                    Set_SimplePanel_New(pnl_set)

                    .Corners.UpperLeft = sn(5)
                    .Corners.UpperRight = sn(5)
                    .Corners.LowerLeft = sn(20)
                    .Corners.LowerRight = sn(20)

                    .Height = y + sn(20)
                    .Top = Skin.Background.FramePos_bottom - .Height - SysTools.sn(10)
                    .Width = CInt(Deckframe.Width * 0.5)
                    ' Half the deck frame width, centred under it. For example, with Deckframe
                    ' Left 100 and Width 800, the width is 400 and Left is 300.
                    .Left = CInt(Deckframe.Left + Deckframe.Width / 2 - .Width / 2)
                    .TextAlign = ContentAlignment.TopCenter
                    .Font = eFont.Font("Arial", sn(11), FontStyle.Regular)
                    .ForeColor = Color.Black
                    .Text = ""
                    .Enabled = True
                End With

                '-------------------------
                but_func(0) = New ButtonProperties(50, True, "Set Start Pos", "SetStartPos", ButtonProperties.eHLStyle.List, EnumPermission.SetupWorkflow)
                but_func(1) = New ButtonProperties(50, True, "Set End Pos", "SetEndPos", ButtonProperties.eHLStyle.List, EnumPermission.SetupWorkflow)

                CreateMenuStrip_new(pnl_set, but_func, ButFunc, MeasureType.Percentage, 0, 1, 0, SysTools.sn(20), 0, 0, False)

                ' ButFunc shares its indices with but_func. Each created button takes its help
                ' text from the matching definition.
                For i As Integer = 0 To 1
                    AddHandler ButFunc(i).ButCLick, AddressOf Me.ButFunc_Click
                    ButFunc(i).HelpIndex = but_func(i).mText
                Next

                ' Holds the highest index used by the bottom strips built so far.
                MaxFuncButs = 1
            End If


            '*************************************

            ''pnl sell all

            If IsNothing(pnlButSellAll) Then
                pnlButSellAll = New pnl_SimplePanel
                With pnlButSellAll

                    .Parent = Me

                    Set_SimplePanel_New(pnlButSellAll)

                    .BorderShow = False

                    .Height = y
                    .Top = Skin.Background.FramePos_bottom - .Height - SysTools.sn(10)
                    .Left = Deckframe.Left
                    ' The width depends on pnl_set.Left, so pnl_set must be positioned first.
                    .Width = pnl_set.Left - .Left - sn(10)
                    .BackColor = Color.Transparent
                    .Enabled = True

                End With


                '-------------------------
                but_func(2) = New ButtonProperties(100, True, "Select All", "SelectAll", ButtonProperties.eHLStyle.Normal, EnumPermission.SetupWorkflow)
                CreateMenuStrip_new(pnlButSellAll, but_func, ButFunc, MeasureType.Percentage, 2, 2, 0, 0, 0, 0, False)
                AddHandler ButFunc(2).ButCLick, AddressOf Me.ButFunc_Click
                ButFunc(2).HelpIndex = but_func(2).mText
                MaxFuncButs = 2
            End If


            ''*****************************************
            '' pnlPortMsg
            If IsNothing(pnlPortMsg) Then
                pnlPortMsg = New pnl_SimplePanel
                With pnlPortMsg

                    .Parent = Me

                    Set_SimplePanel_New(pnlPortMsg)

                    .BorderShow = False

                    .Height = y
                    .Top = Skin.Background.FramePos_bottom - .Height - SysTools.sn(10)
                    .Left = Deckframe.Left
                    .Width = Deckframe.Width
                    .BackColor = Color.Transparent
                    .Enabled = False
                    .Text = "Select the port or channel"

                End With
            End If


            ' Ports mode swaps the start/end and select-all strips for a text prompt. This is
            ' re-evaluated on every call.
            If isPorts Then
                pnl_set.Visible = False
                pnlButSellAll.Visible = False
                pnlPortMsg.Visible = True
            Else
                pnl_set.Visible = True
                pnlButSellAll.Visible = True
                pnlPortMsg.Visible = False
            End If

            '*******************************



            If IsNothing(ButFunc(4)) Then ButFunc(4) = New but_SimpleButton
            If IsNothing(ButFunc(5)) Then ButFunc(5) = New but_SimpleButton


            '*******************************
            ''zoom strip 
            If IsNothing(pnlBut_Zoom) Then
                pnlBut_Zoom = New pnl_SimplePanel
                With pnlBut_Zoom
                    .Parent = Me

                    Set_SimplePanel_New(pnlBut_Zoom)


                    .ColorFillSolid = Color.Transparent
                    .BorderShow = False
                    .TextMargin = New Padding(0)
                    .TextAlign = ContentAlignment.TopCenter

                    .Height = SysTools.sn(190)
                    .Width = CInt(y * 1.5)

                    ' The font size is fitted so "Zoom" fits the panel width.
                    .Font = eFont.Font("Arial Narrow", SysTools.FontSize_ToFit(pnlBut_Zoom, pnlBut_Zoom.TextMargin, "Zoom", 4, 30, -1, -1), FontStyle.Regular)

                    ' ArrowButHeight must be set before the first call, or the zoom strip overlaps
                    ' the arrow buttons.
                    .Top = Deckframe.Top + ArrowButHeight + sn(15)
                    .Left = Deckframe.Left - .Width
                    .Text = "Zoom"
                    .Enabled = True

                End With
                '-------------------------

                but_func(6) = New ButtonProperties(33, True, "+", ButtonProperties.eHLStyle.Normal, EnumPermission.NOTSPECIFIED)
                but_func(7) = New ButtonProperties(34, False, "1:1", ButtonProperties.eHLStyle.Normal, EnumPermission.NOTSPECIFIED)
                but_func(8) = New ButtonProperties(33, False, "-", ButtonProperties.eHLStyle.Normal, EnumPermission.NOTSPECIFIED)

                CreateVerticalFunctionStrip_New(pnlBut_Zoom, but_func, ButFunc, MeasureType.Percentage, 6, 8, 0, sn(24), 0, 0)


                'format
                '+++
                With ButFunc(6)
                    .Font = eFont.Font("Arial", sn(28), FontStyle.Regular)
                    .TextAlign = ContentAlignment.BottomCenter
                    .Corners.UpperRight = 0
                    .Corners.LowerRight = 0
                    .Tag = .Text
                    .HelpIndex = .Text
                End With

                '===
                With ButFunc(7)
                    .Font = eFont.Font("Arial", sn(12), FontStyle.Regular)
                    .TextAlign = ContentAlignment.BottomCenter
                    .Tag = .Text
                    .HelpIndex = .Text
                End With

                '---
                With ButFunc(8)
                    .Font = eFont.Font("Arial", sn(30), FontStyle.Regular)
                    .TextAlign = ContentAlignment.TopCenter
                    .ScrollAccelRate = 50
                    .Corners.UpperRight = 0
                    .Corners.LowerRight = 0
                    .Tag = .Text
                    .HelpIndex = .Text
                End With


                '-------------------------
                'authority level
                For i As Integer = 6 To 8
                    ButFunc(i).AuthTask = EnumPermission.NOTSPECIFIED
                    AddHandler ButFunc(i).ButCLick, AddressOf Me.ButFunc_Click
                Next
            End If


            If IsNothing(pnlBut_Capped) Then
                pnlBut_Capped = New pnl_SimplePanel
                With pnlBut_Capped

                    .Parent = Me.pnl_FuncButtons

                    Set_SimplePanel_New(pnlBut_Capped)

                    .BorderShow = False
                    .TextMargin = New Padding(0)
                    .TextAlign = ContentAlignment.TopCenter

                    .Height = Me.ButtonHeight + SysTools.sn(20)
                    .Top = 0
                    .Left = 0
                    .Width = pnl_FuncButtons.Width
                    .Enabled = True
                    .Font = eFont.Font("Arial Narrow", SysTools.sn(11.0!), System.Drawing.FontStyle.Regular)
                    .Text = "Tubes are Capped"
                    .Visible = True
                End With

                but_func(11) = New ButtonProperties(50, True, "Yes", "Yes", ButtonProperties.eHLStyle.List, EnumPermission.SetupWorkflow)
                but_func(12) = New ButtonProperties(50, True, "No", "No", ButtonProperties.eHLStyle.List, EnumPermission.SetupWorkflow)

                CreateMenuStrip_new(pnlBut_Capped, but_func, ButFunc, MeasureType.Percentage, 11, 12, 0, SysTools.sn(20), 0, 0, False)
                For i As Integer = 11 To 12
                    With ButFunc(i)
                        .HLStyle = but_SimpleButton.eHLStyle.List
                        .HelpIndex = "Tubes Capped"
                        AddHandler .ButCLick, AddressOf Me.ButFunc_Click
                    End With

                Next
            End If
            If Not IsAccessory Then
                pnlBut_Capped.Enabled = True
                pnlBut_Capped.Visible = True

                ' NotCapped hides the capped choice entirely. NotSet is shown as "Yes", the same
                ' as Capped.
                If _EdDeckGroup.ObjCapped = EnumCapped.NotCapped Then
                    pnlBut_Capped.Enabled = False
                    pnlBut_Capped.Visible = False

                Else
                    If _EdDeckGroup.ObjCapped = EnumCapped.Capped Or (_EdDeckGroup.ObjCapped = EnumCapped.NotSet) Then
                        ButFunc(11).HLState = True
                        ButFunc(12).HLState = False
                    Else
                        ButFunc(11).HLState = False
                        ButFunc(12).HLState = True
                    End If
                End If
            Else
                ' For accessories the panel is disabled, but its visibility is left unchanged.
                pnlBut_Capped.Enabled = False
            End If

            '*******************************


            '''
            '' pnlBut_Barcode
            If IsNothing(pnlBut_Barcode) Then
                pnlBut_Barcode = New pnl_SimplePanel
                With pnlBut_Barcode

                    .Parent = Me.pnl_FuncButtons

                    Set_SimplePanel_New(pnlBut_Barcode)

                    .ColorFillSolid = Color.Transparent
                    .BorderShow = False
                    .TextMargin = New Padding(0)
                    .TextAlign = ContentAlignment.TopCenter

                    .Height = Me.ButtonHeight + SysTools.sn(20)
                    ' The stacking order is fixed from the capped panel's Top and Height, even
                    ' when the capped panel is hidden.
                    .Top = pnlBut_Capped.Top + pnlBut_Capped.Height + sn(7)
                    .Left = 0
                    .Width = pnl_FuncButtons.Width
                    .Enabled = True
                    If MyPorts And (SysData.UofW.Tools.ContainsToolType(ToolData.EnumToolType.BARCODE)) Then
                        .Visible = True
                    Else
                        .Visible = False
                    End If
                    .Font = eFont.Font("Arial Narrow", SysTools.sn(11.0!), System.Drawing.FontStyle.Regular)
                    .Text = "Record Barcodes"
                End With

                '-------------------------
                but_func(9) = New ButtonProperties(50, True, "Yes", "Yes", ButtonProperties.eHLStyle.List, EnumPermission.SetupReagents)
                but_func(10) = New ButtonProperties(50, True, "No", "No", ButtonProperties.eHLStyle.List, EnumPermission.SetupReagents)

                CreateMenuStrip_new(pnlBut_Barcode, but_func, ButFunc, MeasureType.Percentage, 9, 10, 0, SysTools.sn(20), 0, 0, False)
                For i As Integer = 9 To 10
                    With ButFunc(i)
                        .HLStyle = but_SimpleButton.eHLStyle.List
                        .HelpIndex = "Record Barcodes"
                        .AuthTask = EnumPermission.SetupWorkflow
                        AddHandler .ButCLick, AddressOf Me.ButFunc_Click
                    End With
                Next
            End If

            '-------------------------
            If Not IsAccessory Then
                ' Barcode support is decided by the rack class of the group's start rack. ClassID
                ' is trimmed before the lookup.
                Dim rc As String = Trim(_EdRacks(_EdDeckGroup.GroupStartRack).ClassID)
                RackClass = SysData.UofW.RackClasses.GetSingle(rc)
                If RackClass.CanBarcode Then

                    pnlBut_Barcode.Enabled = True
                    pnlBut_Barcode.Visible = SysData.UofW.Tools.ContainsToolType(ToolData.EnumToolType.BARCODE)

                    If _EdDeckGroup.RecordBarCodes Then
                        ButFunc(9).HLState = True
                        ButFunc(10).HLState = False
                    Else
                        ButFunc(9).HLState = False
                        ButFunc(10).HLState = True
                    End If
                Else
                    pnlBut_Barcode.Enabled = False
                    pnlBut_Barcode.Visible = False


                End If
            Else
                pnlBut_Barcode.Enabled = False
            End If

            ' This check uses the selected group's current rack, while the barcode and tube type
            ' logic uses the group's start rack. The two can differ.
            obj = EditWorkFlow.DeckGroups(SelectedGroup).CurrentRack.ClassID

            ls = SysData.UofW.RackClasses.GetSingle(obj)
            flg = False

            ' Racks whose current class ID is "0056", "0021" or "0020" get no volume validation or
            ' tube type controls, and flg stays False for them.
            If obj <> "0056" And obj <> "0021" And obj <> "0020" Then
                ' The panel is created only when the group has a volume validation value. When the
                ' value is NotSet, a panel left from an earlier call is only disabled.
                If Not _EdDeckGroup.EnableVolumeValidaion = EnumEnableVolumeValidation.NotSet Then
                    If IsNothing(pnlBut_EnableVolumeValidation) Then
                        pnlBut_EnableVolumeValidation = New pnl_SimplePanel
                        With pnlBut_EnableVolumeValidation

                            .Parent = Me.pnl_FuncButtons

                            Set_SimplePanel_New(pnlBut_EnableVolumeValidation)

                            .BorderShow = False
                            .TextMargin = New Padding(0)
                            .TextAlign = ContentAlignment.TopCenter

                            .Height = Me.ButtonHeight + SysTools.sn(20)
                            .Top = pnlBut_Capped.Top + pnlBut_Capped.Height + sn(7)
                            .Left = 0
                            .Width = pnl_FuncButtons.Width
                            .Enabled = True
                            .Font = eFont.Font("Arial Narrow", SysTools.sn(11.0!), System.Drawing.FontStyle.Regular)
                            .Text = "Enable Volume Validation"

                        End With
                        but_func(17) = New ButtonProperties(50, True, "Yes", "Yes", ButtonProperties.eHLStyle.List, EnumPermission.SetupWorkflow)
                        but_func(18) = New ButtonProperties(50, True, "No", "No", ButtonProperties.eHLStyle.List, EnumPermission.SetupWorkflow)

                        CreateMenuStrip_new(pnlBut_EnableVolumeValidation, but_func, ButFunc, MeasureType.Percentage, 17, 18, 0, SysTools.sn(20), 0, 0, False)
                        For i As Integer = 17 To 18
                            With ButFunc(i)
                                .HLStyle = but_SimpleButton.eHLStyle.List
                                .HelpIndex = "Enable Volume Validation"
                                AddHandler .ButCLick, AddressOf Me.ButFunc_Click
                            End With
                        Next
                    End If
                End If
                If _EdDeckGroup.EnableVolumeValidaion = EnumEnableVolumeValidation.NotSet Then
                    If Not IsNothing(pnlBut_EnableVolumeValidation) Then
                        pnlBut_EnableVolumeValidation.Enabled = False
                    End If
                Else
                    ' ButFunc(17) and ButFunc(18) exist here because reaching this branch means
                    ' the creation block above could run with a set value.
                    If _EdDeckGroup.EnableVolumeValidaion = EnumEnableVolumeValidation.Enable Then
                        ButFunc(17).HLState = True
                        ButFunc(18).HLState = False
                    ElseIf _EdDeckGroup.EnableVolumeValidaion = EnumEnableVolumeValidation.Disable Then
                        ButFunc(17).HLState = False
                        ButFunc(18).HLState = True
                    End If
                End If
                '''
                '' pnlBut_VolSelect

                If IsNothing(pnl_VolSelect) Then
                    pnl_VolSelect = New pnl_SimplePanel
                    With pnl_VolSelect

                        .Parent = Me.pnl_FuncButtons

                        Set_SimplePanel_New(pnl_VolSelect)

                        .ColorFillSolid = Color.Transparent
                        .BorderShow = False
                        .TextMargin = New Padding(0)
                        .TextAlign = ContentAlignment.TopCenter

                        .Height = Me.ButtonHeight + SysTools.sn(20)
                        .Top = pnlBut_Barcode.Top + pnlBut_Barcode.Height + sn(7)
                        .Left = 0
                        .Width = pnl_FuncButtons.Width
                        .Enabled = True

                        If _EdRacks(_EdDeckGroup.StartRack).RackClass.HasVolumeRange Then
                            .Visible = True
                            .Tag = "Volume Select"
                            .Text = "Tube Volume - (Tube Height)"
                        Else
                            If _EdRacks(_EdDeckGroup.StartRack).RackClass.DefaultObjVolumeRange.StartsWith("<") Then
                                .Visible = True
                                ' DefaultObjVolumeRange is read as "<first>second": the part
                                ' before ">" builds the tag and the part after builds the caption.
                                ' For example "<Tube>Size" gives tag "Tube Select" and text
                                ' "Selected Size". A value that starts with "<" must contain ">",
                                ' or indexing (1) throws.
                                .Tag = String.Format("{0} Select", _EdRacks(_EdDeckGroup.StartRack).RackClass.DefaultObjVolumeRange.Replace("<", "").Split(">"c)(0))
                                .Text = String.Format("Selected {0}", _EdRacks(_EdDeckGroup.StartRack).RackClass.DefaultObjVolumeRange.Replace("<", "").Split(">"c)(1))
                            Else
                                .Visible = False
                            End If
                        End If

                        .Font = eFont.Font("Arial Narrow", SysTools.sn(11.0!), System.Drawing.FontStyle.Regular)
                    End With


                    btnTubeType = New but_ListButton
                    With btnTubeType
                        .Parent = pnl_VolSelect
                        .Top = sn(20)
                        .Height = pnl_VolSelect.Height - .Top
                        Set_SimpleListButton_New(btnTubeType, but_ListButton.eStyle.Task)
                        .AuxSpacePercent = 0.0!
                        .BorderFillBlend = New DaltaraControlClass({Skin.FuncButtons.Border, Skin.FuncButtons.Border}, {0.0!, 1.0!})
                        .ColorFillSolid = Skin.FuncButtons.BackColor
                        .ForeColor = Skin.FuncButtons.ForeColor
                        .BorderShow = True
                        .BorderWidth = sn(1)
                        .Left = 0
                        .Width = pnl_VolSelect.Width
                        .Enabled = True
                        .Tag = pnl_VolSelect.Tag

                        If _EdRacks(_EdDeckGroup.StartRack).RackClass.HasVolumeRange Then
                            .Visible = True
                        Else
                            If _EdRacks(_EdDeckGroup.StartRack).RackClass.DefaultObjVolumeRange.StartsWith("<") Then
                                .Visible = True

                            Else
                                .Visible = False
                                ' When the rack offers no volume choice, the rack's MaxTubeVolume
                                ' is pushed to the sample volume task. This happens only when the
                                ' button is first created.
                                SetMaxVolumeForSetSampleVolumeTask(_EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume, True)
                            End If
                        End If

                        .Font = eFont.Font("Arial Narrow", SysTools.sn(11.0!), System.Drawing.FontStyle.Regular)
                        AddHandler .ButCLick, AddressOf Me.btnTubeType_Click
                    End With
                End If
                ' flg means a tube type is settled. It is cleared again below whenever the user
                ' still has to pick one, and it is passed on to the needle offset and volume
                ' editors.
                flg = True


                If _EdRacks(_EdDeckGroup.StartRack).RackClass.HasVolumeRange Then
                    pnl_VolSelect.Visible = True
                    ' A zero MaxTubeVolume counts as no tube chosen, even when IsTubeTypeSelected
                    ' is True. The button then flashes "Select" and the settings below are drawn
                    ' with flg False.
                    If _EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume = 0.0F Or (Not _EdRacks(_EdDeckGroup.StartRack).IsTubeTypeSelected) Then
                        btnTubeType.Text = "Select"
                        _IsTubeTypeSelected = False

                        Button_Flash.FlashText(btnTubeType,
                                               500,
                                               Color.White,
                                               Skin.Orange,
                                               False)

                        flg = False
                    Else
                        Dim tubeType As String = _EdRacks(_EdDeckGroup.StartRack).TubeType
                        btnTubeType.Text = TaskData.FormatSelectedTube(_EdRacks(_EdDeckGroup.StartRack).MaxTubeVolume,
                                                                       tubeType,
                                                                       _EdRacks(_EdDeckGroup.StartRack).DefaultObjectHeight.ToString())
                    End If

                Else
                    If _EdRacks(_EdDeckGroup.StartRack).RackClass.DefaultObjVolumeRange.StartsWith("<") Then
                        Dim doVolumeRange() As String = _EdRacks(_EdDeckGroup.StartRack).RackClass.DefaultObjVolumeRange.Replace("<", "").Split(">"c)
                        pnl_VolSelect.Visible = True
                        ' An empty InstalledSubTool means nothing has been picked yet. Otherwise
                        ' the caption shows the sub-tool class description.
                        If _EdRacks(_EdDeckGroup.StartRack).InstalledSubTool = "" Then
                            btnTubeType.Text = String.Format("Select {0}", doVolumeRange(1))

                            Button_Flash.FlashText(btnTubeType,
                                                   500,
                                                   Color.White,
                                                   Skin.Orange,
                                                   False)
                            flg = False
                        Else
                            btnTubeType.Text = SysData.UofW.SubToolClasses.GetSingle(_EdRacks(_EdDeckGroup.StartRack).InstalledSubTool).Description
                        End If
                    Else
                        pnl_VolSelect.Visible = False
                    End If
                End If
            Else
                flg = False
            End If

            ' The selector is rebuilt on every call for class "0056", replacing any earlier
            ' instance, 74 scaled units from the top of the side panel.
            If True And (obj = "0056") Then
                cartridgeSelector = Nothing
                cartridgeSelector = New CartridgeTypeSelector(Me.pnl_FuncButtons, Me, _EdDeckGroup, sn(74), 0, pnl_FuncButtons.Width, Me.ButtonHeight + SysTools.sn(20))
            End If

            If EditWorkFlow.DeckGroups(SelectedGroup).IsType("TUBE", -1, True) Then
                DrawNeedleBaseOffset(flg)
            End If

            ' The volume editor's top is measured from the bottom of the barcode panel whether or
            ' not that panel is visible.
            DrawVolumeEditor(flg, pnlBut_Barcode.Top + pnlBut_Barcode.Height + sn(7) + ButtonHeight + sn(30) + SysTools.sn(60))

            DrawLayerOption()
            ManageMsg()

            ' Users without workflow setup rights get a note shown.
            If Not Authority.IsAuthorised(EnumPermission.SetupWorkflow) Then
                DisplayNote()
            End If

            UpdateTubeVols()
            Deckframe.Visible = True

            MyParent = Me
            ' loaded is set only after every step above succeeded.
            loaded = True

            DrawFilterLengthInput()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub
#End Region
#Region "Cartridge Filter Length Input"
    Private txt_FilterLengthEntryWarning As pnl_SimpleText

    Private Sub DrawFilterLengthInput()

    End Sub

    ''' <summary>
    ''' Shows and flashes the warning only when the length is strictly above 79.0. A length of
    ''' exactly 79.0 hides it.
    ''' </summary>
    Public Sub UpdateVisibilityOfMaxCartridgeLengthWarning(filterLength As Single)
        If (filterLength > 79.0F) Then
            txt_FilterLengthEntryWarning.Visible = True
            txt_FilterLengthEntryWarning.BringToFront()
            Button_Flash.FlashText(txt_FilterLengthEntryWarning,
                                   500,
                                   Color.Black,
                                   Color.Red,
                                   False)
        Else
            txt_FilterLengthEntryWarning.Visible = False
        End If
    End Sub
#End Region

End Class
