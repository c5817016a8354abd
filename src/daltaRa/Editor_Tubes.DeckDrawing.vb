#Region " Imports "

Imports System.Drawing
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Linq
Imports daltaRa.Common
Imports daltaRa.BusinessLayer
Imports daltaRa.DBMigration
Imports daltaRa.ApplicationLayer
Imports daltaRa.Context
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.Presentation
Imports daltaRa.Sampler
Imports daltaRa.Tasks.Common
Imports daltaRa.Validator
Imports daltaRa.Workflow
Imports daltaRa.Common.Interfaces_C
Imports daltaRa.Common.ExceptionManagement

#End Region

Partial Public Class Editor_Tubes
    Inherits Form

#Region " Variables - Private "

    ''' <summary>
    ''' Deckframe is the fixed window, backpanel slides inside it to scroll, and Deck fills
    ''' backpanel with one cell per mat.
    ''' </summary>
    Private Deck As TableLayoutPanel

    Private backpanel As pnl_SimplePanel
    Private DeckLeftArrow As but_IndentedRound
    Private DeckRightArrow As but_IndentedRound
#Disable Warning IDE1006 ' Naming Styles
#Enable Warning IDE1006 ' Naming Styles

    Private VolWarning As pnl_SimplePanel
    Private pnlBut_Layers As pnl_SimplePanel
    Private volEditorHolder As pnl_SimplePanel
    Private volEditor As pnl_SimplePanel
    Private butVolUnits As but_SimpleButton
    Private VolScrollHolder As pnl_SimplePanel
    Private VolScroll As pnl_SimplePanel

    Private UpArrow As but_IndentedRound
    Private DownArrow As but_IndentedRound
    Private ButSameVol As but_SimpleButton

    Private TotalVol As but_ListButton
    Private pnlNote As pnl_SimplePanel
    Private GroupIsType As EnumGroupIs
    Private m_data As Deck_Data
    Private MyXPos As Integer
    Private StartWidth As Single
    Private StartHeight As Single
    Private butEnterFilterLength As but_SimpleButton
    ''' <summary>
    ''' Set to MatWidth / 55, so 55 deck units span one mat. With MatWidth 110 it is 2.
    ''' </summary>
    Public RunDeckScaling As Double

#End Region

    Sub EnterFilterLength(ByVal sender As but_SimpleButton, ByVal e As MouseEventArgs)
        ' The same class IDs also hide the starting-volume editor in DrawVolumeEditor.
        Dim CurrentRackType As String = EditWorkFlow.DeckGroups(SelectedGroup).CurrentRack.ClassID
        Dim MaxLength As Object = 0
        Dim MinLength As Object = 0
        Dim VolInMicroL As Single = 0
        Dim PreviousLength = butEnterFilterLength.Text

        ' The limits only go into the keypad's range text. This method does not compare the entry
        ' against them. Other rack types leave both at 0 and show "0 - 0".
        If CurrentRackType = "0021" Or CurrentRackType = "0020" Then
            MaxLength = 79
            MinLength = 60
        ElseIf CurrentRackType = "0056" Then
            MaxLength = 96
            MinLength = 60
        End If
        KB_Numeric.Display(Me, sender, False, "Enter Filter Length:", "", $"{MinLength} - {MaxLength}", "mm", EnumDataType.sn, eEntryMode.FromBottom, False, "", "", -1, Nothing, False, Nothing)
        KB_Numeric.ShowDialog(Me)

        ' An empty reply means the entry was cancelled. Any other non-numeric reply changes
        ' nothing here.
        If (dialogMessage <> "" And IsNumeric(dialogMessage)) Then
            VolInMicroL = Convert.ToSingle(dialogMessage)

            butEnterFilterLength.Text = dialogMessage
            ' A zero entry is stored as -1 on every deck object, not as 0.
            If VolInMicroL = 0 Then
                VolInMicroL = -1
            End If
            ' Every object in the edited group gets the same length. The workflow group's first
            ' object also gets it as its tube volume.
            For i = 0 To _EdDeckGroup.DeckObjects.Count - 1
                _EdDeckGroup.DeckObjects(i).ObjLength = VolInMicroL
            Next
            butEnterFilterLength.Text = VolInMicroL.ToString()
            EditWorkFlow.DeckGroups(SelectedGroup).DeckObjects(0).SetTubeVolume = VolInMicroL
            SetFilterLengthUI(True)
            UpdateVisibilityOfMaxCartridgeLengthWarning(VolInMicroL)

        ElseIf dialogMessage = "" Then
            butEnterFilterLength.Text = PreviousLength
        End If
        ' Cleared on every path, including cancel and non-numeric input.
        butEnterFilterLength.HLState = False

    End Sub
    Private Sub DisplayNote()

        ' The panel is reused on later calls, and its text and position are reapplied each time.
        If IsNothing(pnlNote) Then pnlNote = New pnl_SimplePanel
        With pnlNote
            .Parent = Me
            Set_SimplePanel_New(pnlNote)
            .Height = sn(30)
            ' Sits 10 scaled units above the frame bottom and spans the deck frame, so Deckframe
            ' must already exist.
            .Top = Skin.Background.FramePos_bottom - .Height - sn(10)
            .Width = Deckframe.Width
            .Left = Deckframe.Left
            .BorderShow = False
            .ForeColor = Skin.DarkestGray
            .TextAlign = ContentAlignment.MiddleCenter
            .Font = eFont.Font("Arial", sn(13), FontStyle.Regular)
            .BringToFront()
            .Text = "Tube Editor Is View Only"
            .Visible = True
        End With

    End Sub
    ''' <summary>
    ''' Converts deck units to pixels. A string goes through Val first, so non-numeric text gives 0.
    ''' Example: RunDeckScaling 2 and ScaleFactor 1 turn 220 into 440. The result is rounded to
    ''' Integer.
    ''' </summary>
    Function ds(value) As Integer Implements Common.Interfaces_C.iDS.ds

        If TypeOf value Is String Then value = Val(value)

        Return (Val(value) * RunDeckScaling * ScaleFactor)
    End Function
    Private Sub DrawDeck(ByVal NoOfMats As Integer)

        Try

            Dim vm As Integer
            vm = NoOfMats
            If vm > VisibleMats Then
                vm = 8
            End If

            ' The frame and its size are fixed on the first call. Later calls with a different mat
            ' count keep the first MatWidth and width.
            If IsNothing(Deckframe) Then
                Deckframe = New pnl_SimplePanel
                With Deckframe
                    .Parent = Me
                    .Visible = False 'temp used to check deck framing in daltaRaDeck
                    Set_SimplePanel_New(Deckframe)
                    .ColorFillSolid = Skin.DeckGraphics.Deck_Monument_Offset
                    .Top = PageTop + sn(15)
                    .Corners = New CornersProperty(2)
                    .BorderWidth = sn(1)
                    .BorderShow = True
                    .BorderFillBlend = New DaltaraControlClass(New Color() {Color.DarkGray, Color.DimGray}, New Single() {0.0F, 1.0F})
                    ' The height is taken first because the mat width comes from it: six mats fill
                    ' the frame height.
                    .Height = Skin.Background.FramePos_bottom - 52 - sn(6) - sn(20) - .Top
                    ' Example: a height of 600 gives MatWidth 100, a frame width of 100 *
                    ' VisibleMats, and RunDeckScaling about 1.82.
                    MatWidth = .Height / 6
                    .Width = MatWidth * VisibleMats
                    RunDeckScaling = (MatWidth) / 55
                End With
            End If

            ' Recomputed on every call, so the frame is re-centred even when it is reused. It is
            ' then shifted 80 scaled units left.
            MyXPos = (Skin.Background.FramePos_right - sn(Skin.Background.FramePos_left + 10)) / 2 - (Deckframe.Width / 2) - sn(80)
            Deckframe.Location = New Point(MyXPos, Deckframe.Top)

            If IsNothing(DeckLeftArrow) Then
                DeckLeftArrow = New but_IndentedRound
                With DeckLeftArrow
                    .Parent = Me
                    Set_ArrowButton_New(DeckLeftArrow, ButtonDirection.Left)
                    .Tag = "Left"
                    ' Visibility comes from the mat count on the first call only, because the
                    ' arrow is created once.
                    If NoOfMats > 8 Then
                        .Visible = True
                    Else
                        .Visible = False
                    End If
                    .Enabled = False
                    .Width = ArrowButHeight
                    .Height = ArrowButHeight
                    .Left = Deckframe.Left - .Width - sn(6)
                    .Top = Deckframe.Top
                    .AuthTask = 0
                    AddHandler DeckLeftArrow.ButCLick, AddressOf DeckScrollLeft
                End With
            End If

            If IsNothing(DeckRightArrow) Then
                DeckRightArrow = New but_IndentedRound
                With DeckRightArrow
                    .Parent = Me
                    Set_ArrowButton_New(DeckRightArrow, ButtonDirection.Right)
                    If NoOfMats > 8 Then
                        .Visible = True
                    Else
                        .Visible = False
                    End If
                    .Enabled = False
                    .Tag = "List"
                    .Width = ArrowButHeight
                    .Height = ArrowButHeight
                    .Left = Deckframe.Left + Deckframe.Width + sn(6)
                    .Top = Deckframe.Top
                    .AuthTask = 0
                    AddHandler DeckRightArrow.ButCLick, AddressOf DeckScrollRight
                End With
            End If

            CreateDeck(NoOfMats)

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub
    Private Sub DeckScrollLeft(ByVal sender As but_IndentedRound, ByVal e As EventArgs)

        ' Keeps backpanel.Left between -(backpanel.Width - Deckframe.Width) and 0. Example: a 1200
        ' backpanel in an 800 frame stops at -400.
        If Math.Abs(backpanel.Left) + Deckframe.Width < backpanel.Width Then
            ' Scrolls one scaled mat width per click, then clamps at the last full view.
            backpanel.Left -= (MatWidth * ScaleFactor)
            If Math.Abs(backpanel.Left) > backpanel.Width - Deckframe.Width Then
                backpanel.Left = -1 * (backpanel.Width - Deckframe.Width)
            End If
        Else
            backpanel.Left = -1 * (backpanel.Width - Deckframe.Width)
        End If

    End Sub
    Private Sub DeckScrollRight(ByVal sender As but_IndentedRound, ByVal e As EventArgs)

        ' Mirror of DeckScrollLeft: steps one scaled mat back and clamps at 0, the first mat.
        If backpanel.Left < 0 Then
            backpanel.Left += +(MatWidth * ScaleFactor)
            If backpanel.Left > 0 Then backpanel.Left = 0
        Else
            backpanel.Left = 0
        End If

    End Sub
    ''' <summary>
    ''' Errors, including those from CreateBackPanel, are logged and not rethrown, so the deck may
    ''' be left partly built.
    ''' </summary>
    Private Sub CreateDeck(ByVal noofMats As Integer)

        Try

            CreateBackPanel(noofMats)

            ' Deck is reused, so styles added here are added on top of any already present.
            If IsNothing(Deck) Then Deck = New TableLayoutPanel
            With Deck

                .Parent = backpanel
                .Dock = DockStyle.Fill
                .RowCount = 1
                .ColumnCount = noofMats
                .RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single
                For cnt = 1 To noofMats
                    ' Each width is rounded to a whole percent. With 8 mats, 12.5 becomes 12.
                    .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, CInt(100 / noofMats)))
                Next

                .BackColor = Color.Transparent ' Safety Color
                .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single

                .BringToFront()

            End With

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub
    Private Sub CreateBackPanel(ByVal noofmats As Integer)

        ' Parent and colour are set only when the panel is created. Size and location are
        ' reapplied on every call.
        If IsNothing(backpanel) Then
            backpanel = New pnl_SimplePanel
            backpanel.Parent = Deckframe
            backpanel.BackColor = Skin.DeckGraphics.Deck_Monument_Offset
        End If

        With backpanel

            Dim yy As Integer
            yy = MatWidth * noofmats

            ' The first value tested is MatWidth * noofmats, which is always a multiple of
            ' noofmats. So yy ends as that product, e.g. 100 * 10 = 1000. A noofmats of 0 throws
            ' on Mod and is caught in CreateDeck.
            For cnt As Integer = (MatWidth * noofmats) To 0 Step -1
                If cnt Mod noofmats = 0 Then
                    yy = cnt
                    Exit For
                End If
            Next

            ' The size is scaled by ScaleFactor, while StartWidth and StartHeight keep the
            ' unscaled values.
            .Size = New Size(yy * ScaleFactor, .Parent.Height * ScaleFactor)

            .Location = New Point(sn(0), sn(0))
            .BringToFront()

            StartWidth = yy
            StartHeight = .Parent.Height
        End With

    End Sub
    Private Sub DrawAccDeck(ByVal AccId As String)

        Try

            ' Everything below runs only when no frame exists yet, so an accessory layout is built
            ' once per form.
            If IsNothing(Deckframe) Then

                ' The rack-class lookup fails for an unknown AccId. That exception is caught and
                ' logged below.
                Dim MaxMats As Integer = Data.SysData.UofW.RackClasses.GetSingle(AccId).MatSpan
                ' Limits the panel to the number of mats the frame can show.
                If MaxMats > VisibleAccMats Then
                    MaxMats = VisibleAccMats
                End If

                If IsNothing(Deckframe) Then Deckframe = New pnl_SimplePanel
                With Deckframe
                    .Parent = Me
                    .Visible = True
                    Set_SimplePanel_New(Deckframe)
                    .ColorFillSolid = Color.FromArgb(40, 40, 40)
                    .Top = PageTop + sn(15)
                    .Corners = New CornersProperty(2)
                    .BorderWidth = sn(1)
                    .BorderShow = True
                    .BorderFillBlend = New DaltaraControlClass(New Color() {Color.DarkGray, Color.DimGray}, New Single() {0.0F, 1.0F})
                    .Height = Skin.Background.FramePos_bottom - 52 - sn(6) - sn(20) - .Top
                    ' Mats here stack vertically, so the height is divided by VisibleAccMats
                    ' rather than 6.
                    MatWidth = CInt(.Height / VisibleAccMats)
                    RunDeckScaling = (MatWidth) / 55
                    ' 220 deck units are four 55-unit mats, so the frame is four mat widths wide
                    ' times ScaleFactor. Example: MatWidth 100 and ScaleFactor 1 give 400.
                    .Width = ds(220)
                End With

                MyXPos = (Skin.Background.FramePos_right - sn(Skin.Background.FramePos_left + 10)) / 2 - (Deckframe.Width / 2) - sn(80)
                Deckframe.Location = New Point(MyXPos, Deckframe.Top)

                ' BackPanel
                If IsNothing(backpanel) Then backpanel = New pnl_SimplePanel
                With backpanel
                    .Parent = Deckframe
                    Set_SimplePanel_New(backpanel)
                    .Width = Deckframe.Width
                    .Height = (MatWidth * MaxMats)
                    ' Centred inside the frame. With MaxMats below VisibleAccMats, the unused
                    ' height splits evenly above and below.
                    .Top = Deckframe.Height / 2 - .Height / 2
                    .Left = Deckframe.Width / 2 - .Width / 2
                    .BackColor = Skin.DeckGraphics.Deck_Monument_Offset
                    .BringToFront()
                    StartWidth = .Width
                    StartHeight = .Height
                End With

                ' Deck Panel
                If IsNothing(Deck) Then Deck = New TableLayoutPanel
                With Deck

                    .Parent = backpanel
                    .Dock = DockStyle.Fill
                    .RowCount = VisibleAccMats
                    .ColumnCount = 1
                    ' One row style sized for MaxMats rows is added, while RowCount is
                    ' VisibleAccMats.
                    .RowStyles.Add(New RowStyle(SizeType.Percent, CInt(100 / MaxMats)))
                    .ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                    .BackColor = Color.Transparent  ' Safety Color
                    .BringToFront()

                End With

                If IsNothing(DeckLeftArrow) Then
                    DeckLeftArrow = New but_IndentedRound
                    With DeckLeftArrow
                        .Parent = Me
                        Set_ArrowButton_New(DeckLeftArrow, ButtonDirection.Left)
                        .Tag = "Left"
                        ' MaxMats is already capped at VisibleAccMats, so the arrows show only
                        ' when that cap exceeds 8.
                        If MaxMats > 8 Then
                            .Visible = True
                        Else
                            .Visible = False
                        End If
                        .Enabled = False
                        .Width = ArrowButHeight
                        .Height = ArrowButHeight
                        .Left = Deckframe.Left - .Width - sn(6)
                        .Top = Deckframe.Top
                        .AuthTask = 0
                        AddHandler DeckLeftArrow.ButCLick, AddressOf DeckScrollLeft
                    End With
                End If

                If IsNothing(DeckRightArrow) Then
                    DeckRightArrow = New but_IndentedRound
                    With DeckRightArrow
                        .Parent = Me
                        Set_ArrowButton_New(DeckRightArrow, ButtonDirection.Right)
                        If MaxMats > 8 Then
                            .Visible = True
                        Else
                            .Visible = False
                        End If
                        .Enabled = False
                        .Tag = "List"
                        .Width = ArrowButHeight
                        .Height = ArrowButHeight
                        .Left = Deckframe.Left + Deckframe.Width + sn(6)
                        .Top = Deckframe.Top
                        .AuthTask = 0
                        AddHandler DeckRightArrow.ButCLick, AddressOf DeckScrollRight
                    End With
                End If
            End If

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub
    Private Sub DrawLayerOption()

        ' The layer option is offered only when the group's start rack class has an "L" in its mat
        ' segments.
        Dim HasLayers As Boolean = _EdRacks(_EdDeckGroup.GroupStartRack).RackClass.MatSegments.Contains("L")

        If HasLayers Then

            ' Built once. The buttons and their handlers are never recreated, so handlers are not
            ' added twice.
            If pnlBut_Layers Is Nothing Then

                pnlBut_Layers = New pnl_SimplePanel

                With pnlBut_Layers
                    .Parent = Me
                    Set_SimplePanel_New(pnlBut_Layers)

                    .TextMargin = New Padding(0)
                    .TextAlign = ContentAlignment.TopCenter

                    .Height = ButtonHeight + sn(20)
                    ' Aligned so its bottom edge matches the frame bottom, just right of the
                    ' frame. It needs Deckframe and pnl_FuncButtons to exist.
                    .Top = Deckframe.Top + Deckframe.Height - .Height
                    .Width = pnl_FuncButtons.Width
                    .Left = Deckframe.Left + Deckframe.Width + sn(10)
                    .Enabled = True

                    .Font = eFont.Font("Arial Narrow", sn(11.0F), FontStyle.Regular)
                    .ForeColor = Color.Black
                    .Text = "Show individual layers"

                    .BringToFront()

                End With

                ' Slots 15 and 16 are used, so but_func and ButFunc must hold at least 17 entries.
                but_func(15) = New ButtonProperties(50, True, "Yes", "Yes", ButtonProperties.eHLStyle.List, 16)
                but_func(16) = New ButtonProperties(50, True, "No", "No", ButtonProperties.eHLStyle.List, 16)

                FunctionButtons.CreateMenuStrip_new(pnlBut_Layers, but_func, ButFunc, MeasureType.Percentage, 15, 16, 0, sn(20), 0, 0, False)
                ' "No" starts highlighted, so individual layers are off by default.
                ButFunc(16).HLState = True

                For cnt = 15 To 16
                    ButFunc(cnt).HelpIndex = "Show Layers"
                    ButFunc(cnt).AuthTask = 0
                    AddHandler ButFunc(cnt).ButCLick, AddressOf ButFunc_Click
                Next

            End If

        End If

    End Sub
    Private Sub DrawVolumeEditor(display As Boolean, ByRef top_ As Integer)

        Try

            NumberOfButs = 0
            VisibleButs = 4
            Dim ZeroauxWidth As Integer = sn(2)
            Dim entity_ As String = "Tube"
            Dim use_entity_ As String = "Tube"

            ' The type match ignores case, and any type containing "PORT" switches every label to
            ' port wording.
            If _EdRacks(_EdDeckGroup.StartRack).RackClass.Type.ToUpper.Contains("PORT") Then
                entity_ = "Reagent Port"
                use_entity_ = "Port"
            End If

            If IsNothing(volEditorHolder) Then volEditorHolder = New pnl_SimplePanel
            With volEditorHolder
                .Parent = pnl_FuncButtons
                Skin_1.Set_SimplePanel_New(volEditorHolder)
                .Top = top_
                .Left = 0
                .Width = pnl_FuncButtons.Width
                ' This height is provisional. It is replaced once the inner panel's height is
                ' known.
                .Height = Deckframe.Height - .Top + sn(24)
                .TextAlign = ContentAlignment.TopCenter
                .Text = $"Starting volumes for {entity_}(s)"
                .Font = eFont.Font("Arial Narrow", sn(11.0F), FontStyle.Regular)
                .ForeColor = Color.Black
                .ColorFillSolid = Color.Transparent
                .Enabled = display
            End With

            If IsNothing(volEditor) Then volEditor = New pnl_SimplePanel
            With volEditor
                .Parent = volEditorHolder
                Skin_1.Set_SimplePanel_New(volEditor)
                .BorderWidth = sn(2)
                .Top = sn(20)
                .Left = 0
                .Width = volEditorHolder.Width
                .Height = sn(120)
                .Font = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)
                .Corners.All = sn(10)
                .TextAlign = ContentAlignment.TopLeft
                .TextMargin = New Padding(0, sn(6), 0, 0)
                .Text = $" {use_entity_} Sel"
                .ForeColor = Skin.LightestWhite
                .ColorFillSolid = Skin.Panels.PanelColor

            End With

            Dim group As Object = EditWorkFlow.DeckGroups(SelectedGroup).CurrentRack.ClassID

            ' The NucStock check runs first. Cartridge rack classes then hide the editor whatever
            ' the group type.
            volEditorHolder.Visible = m_data.GroupIsType <> EnumGroupIs.NucStock
            If (group = "0021") Or (group = "0020") Or (group = "0056") Then
                volEditorHolder.Visible = False
            End If

            If IsNothing(butVolUnits) Then butVolUnits = New but_SimpleButton
            With butVolUnits
                .Parent = volEditor
                Skin_1.Set_FunctionButton_New(butVolUnits, -1)
                .BorderWidth = sn(1)
                .Top = sn(7)
                .Height = sn(17)
                .Width = sn(50)
                .Left = volEditor.Width - .Width - sn(50)
                .Font = eFont.Font("Arial", sn(10.0F), FontStyle.Regular)
                .Text = SetUnitText()
                .AuthTask = EnumPermission.Recipe_WriteVolumes
                ' This handler and the arrow handlers are removed before being added, so a
                ' reused control keeps one of each.
                RemoveHandler .ButCLick, AddressOf ChangeUnits
                AddHandler .ButCLick, AddressOf ChangeUnits
            End With

            If IsNothing(VolScrollHolder) Then VolScrollHolder = New pnl_SimplePanel
            With VolScrollHolder
                .Parent = volEditor
                Skin_1.Set_SimplePanel_New(VolScrollHolder)
                .BorderShow = False
                .Top = sn(27)
                .Left = sn(6)
                .Width = volEditor.Width - .Left - sn(45)
                ' The scroll window shows exactly VisibleButs rows of ButtonHeight.
                .Height = VisibleButs * ButtonHeight
            End With

            If IsNothing(VolScroll) Then VolScroll = New pnl_SimplePanel
            With VolScroll
                .Parent = VolScrollHolder
                Skin_1.Set_SimplePanel_New(VolScroll)
                .Top = sn(0)
                .Left = sn(0)
                .Width = VolScrollHolder.Width - (.Left * 2)
                .Height = VolScrollHolder.Height - (.Top * 2)
            End With

            If IsNothing(TotalVol) Then TotalVol = New but_ListButton
            With TotalVol
                .Parent = volEditor
                Skin_1.Set_ListButton_New(TotalVol, but_ListButton.eStyle.Task)
                .HLStyle = but_ListButton.eHLStyle.None
                .Style = but_ListButton.eStyle.Vars
                .Corners.All = 0
                .BorderShow = False
                .ColorFillSolid = Color.Transparent
                ' Each control below is placed from the bottom of the one above. TotalVol must be
                ' positioned before ButSameVol, and both before the panel heights are fixed.
                .Top = VolScrollHolder.Top + VolScrollHolder.Height + sn(5)
                .Height = sn(30)
                .AuxSpacePercent = 60
                .AuxTextAlign = ContentAlignment.MiddleRight
                .Font = eFont.Font("Calibri", sn(12.0F), FontStyle.Bold)
                .AuxFont = eFont.Font("Calibri", sn(12.0F), FontStyle.Bold)
                .TextMargin = New Padding(0, 0, 0, 0)
                .TextAlign = ContentAlignment.MiddleLeft
                .Left = VolScrollHolder.Left
                .Width = VolScrollHolder.Width + sn(35)
                .Text = "Total:"
                .AuxText = ""
            End With

            ' Created once, so its text and tag keep the tube or port wording of the first call.
            If IsNothing(ButSameVol) Then

                ButSameVol = New but_SimpleButton
                With ButSameVol
                    .Parent = volEditor
                    .Height = ButtonHeight
                    Skin_1.Set_FunctionButton_New(ButSameVol, -1)
                    .Top = TotalVol.Top + TotalVol.Height + sn(5)
                    .Left = sn(6)
                    .Width = volEditor.Width - (2 * .Left)
                    .Text = $"Set All {use_entity_}s"
                    .HelpIndex = .Text
                    .Tag = use_entity_
                    .AuthTask = EnumPermission.Recipe_WriteVolumes
                    AddHandler .ButCLick, AddressOf SetAllVolumes
                End With

            End If

            ' The panel heights are set only after ButSameVol is placed, because they grow to its
            ' bottom edge plus 5.
            volEditor.Height = ButSameVol.Top + ButSameVol.Height + sn(5)
            volEditorHolder.Height = volEditor.Top + volEditor.Height

            If IsNothing(UpArrow) Then UpArrow = New but_IndentedRound
            With UpArrow
                .Parent = volEditor
                Skin_1.Set_ArrowButton_New(UpArrow, ButtonDirection.Up)
                .Tag = "List"
                .Enabled = False
                .ScrollPause = 200 ' milliseconds before 2nd scroll
                .ScrollAccelRate = 20 ' milliseconds per 1 milliseconds before 2nd scroll
                .Width = sn(30)
                .Height = sn(30)
                .Left = volEditor.Width - .Width - sn(5)
                ' The up and down arrows sit 20 scaled units above and below the scroll window's
                ' midpoint, leaving a 40-unit gap between them.
                .Top = (VolScrollHolder.Top + (VolScrollHolder.Height / 2)) - .Height - sn(20)
                .AuthTask = EnumPermission.None
                RemoveHandler .ButCLick, AddressOf UpArrow_Click
                AddHandler .ButCLick, AddressOf UpArrow_Click
            End With

            If IsNothing(DownArrow) Then DownArrow = New but_IndentedRound
            With DownArrow
                .Parent = volEditor
                Skin_1.Set_ArrowButton_New(DownArrow, ButtonDirection.Down)
                .Enabled = False
                .ScrollPause = 200 ' milliseconds before 2nd scroll
                .ScrollAccelRate = 20 ' milliseconds per 1 milliseconds before 2nd scroll
                .Width = sn(30)
                .Height = sn(30)
                .Left = volEditor.Width - .Width - sn(5)
                .Top = (VolScrollHolder.Top + (VolScrollHolder.Height / 2)) + sn(20)
                .AuthTask = EnumPermission.None
                RemoveHandler .ButCLick, AddressOf DWNArrow_Click
                AddHandler .ButCLick, AddressOf DWNArrow_Click
            End With

            If IsNothing(VolWarning) Then VolWarning = New pnl_SimplePanel
            With VolWarning
                .Parent = pnl_FuncButtons
                Set_SimplePanel_New(VolWarning)
                .ForeColor = Color.Orange
                ' Placed under the holder's final height, so this must follow the height update
                ' above.
                .Top = volEditorHolder.Top + volEditorHolder.Height + sn(5)
                .Font = eFont.Font("Arial Narrow", sn(12), FontStyle.Regular)
                .Height = sn(50)
                .Left = 0
                .Width = pnl_FuncButtons.Width
                .BringToFront()
                .Text = $"Volumes are optional but must be set if using {use_entity_}s for reagents"
                .Visible = display
            End With

            ' Runs last, once all volume controls exist.
            DisplayVolumeInUnits()

        Catch ex As Exception
            ' Errors are only logged, so a failure partway leaves the editor partly built.
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

End Class
