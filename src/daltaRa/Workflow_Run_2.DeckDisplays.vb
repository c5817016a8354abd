Imports daltaRa.Common
Imports daltaRa.Data.SysData
Imports daltaRa.Database
Imports daltaRa.Database.DeckData

Partial Class Workflow_Run_2
    Inherits System.Windows.Forms.Form

    'RackSpe

    Private Sub ShowManualToolReleaseGuideIfRequired()

        If Sampler.daltaRaSampler.Instance.IsToolEngaged Then
            Common.Msg.dialogMessage = ""
            Common.Msg.dialogReply = DialogResult.None
            FrmDialog.DisplayMessage(Common.AppGlobals.MANUAL_TOOL_RELEASE_GUIDE, "Ok", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
            FrmDialog.ShowDialog(Me)
            Common.Msg.dialogMessage = ""
            Common.Msg.dialogReply = DialogResult.None
        End If
    End Sub


    ''' <summary>
    ''' With App.Mode non-empty no dialog is shown and "" is returned, so callers must treat "" as
    ''' "no choice made".
    ''' </summary>
    Private Function DisplayEndRunMessage(ByVal message As String, ByVal buttonsString As String) As String

        If App.Mode.Length > 0 Then Return ""

        ' The tool-release guide, if needed, is shown and closed before the end-of-run message, so
        ' the two dialogs never overlap.
        ShowManualToolReleaseGuideIfRequired()
        Dim response As String = ""
        ' The shared dialog state is cleared first so a reply left by an earlier dialog cannot be
        ' read as this one's answer.
        Common.Msg.dialogMessage = ""
        Common.Msg.dialogReply = DialogResult.None
        ' The export button is offered only when there is sample data, and it always comes before
        ' the caller's buttons.
        If SavedRelationships.Instance.HasData() Then
            buttonsString = "Export Sample Data" & "|" & buttonsString
        End If
        FrmDialog.DisplayMessage(message, buttonsString, Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
        FrmDialog.ShowDialog(Me)
        ' The reply is copied here because the shared state is cleared again before returning.
        response = Common.Msg.dialogMessage
        ' This compares against the upper-case caption, so it depends on the dialog reporting
        ' button captions in upper case.
        If Common.Msg.dialogMessage = "EXPORT SAMPLE DATA" Then
            Dim ed As Editor_Workflow = New Editor_Workflow()
            ed.ExportCSV(True, True)
            ed = Nothing
        End If
        ' The export button stays available and flashing after the dialog whenever data exists,
        ' whether or not an export was just done.
        If SavedRelationships.Instance.HasData() Then
            If IsNothing(exportSampleTableButton) = False Then
                exportSampleTableButton.Enabled = True
                exportSampleTableButton.Visible = True
                Button_Flash.FlashText(exportSampleTableButton, 500, Color.White, Color.Orange, False)
            End If
        End If
        Common.Msg.dialogMessage = ""
        Common.Msg.dialogReply = DialogResult.None
        Return response

    End Function

    Private Sub DisplayLogo()

        Me.logoHolder = New pnl_SimplePanel
        With Me.logoHolder
            .Parent = ControlPanel_Holder
            Set_SimplePanel_New(Me.logoHolder)

            .Top = sn(6)
            ' This leaves an sn(6) gap above the logo and the same gap down to the run control
            ' frame.
            .Height = pnlRunControlFrame.Top - .Top * 2
            ' This keeps the 330:34 aspect of the status pill image, e.g. a height of 34 gives a
            ' width of 330.
            .Width = .Height * (330 / 34)
            .Left = ControlPanel_Holder.Width - .Width - sn(6)
            .BackgroundImageLayout = ImageLayout.Zoom
            .BackgroundImage = Images.SetBitmap(My.Resources.daltaRa_Status_Pill, Color.FromArgb(0, 255, 0))

        End With

        RunCommands.graphicOnly = False
        Dim LEDColorToUse As Common.SamplerData.LEDColors = Common.SamplerData.LEDColors.Ready
        SetInstrumentLogoColor(LEDColorToUse, False)

    End Sub

    Public Sub SetInstrumentLogoColor(ByVal LEDColor As Common.SamplerData.LEDColors, Optional ByVal withInstr As Boolean = True, Optional ByVal flashrate As Integer = 0)
        RunCommands.Set_InstrumentLogoColor(LEDColor, withInstr, flashrate)
    End Sub

    Private Function DisplayRacks(Optional ByVal RacksOnly As Boolean = False, Optional ByVal Reload As Boolean = False) As Boolean

        ' Reload skips the progress display so a redraw during a run does not pop up the wait
        ' window.
        If Reload = False Then WaitDisplay(wr, True, "Creating Deck Display", "...Loading Racks...", Nothing, Nothing, Nothing, Nothing, -1)

        ' Errors are ignored while old graphics are torn down, because any of these arrays may be
        ' unset or partly filled.
        On Error Resume Next
        ' The cover strip is ds(3) high along the deck top; racks are drawn ds(3) lower so their
        ' bottom edge sits under it.
        GlobalForms.wrb.coverstrip = New pnl_SimplePanel
        With GlobalForms.wrb.coverstrip
            .Parent = Me
            .Top = gRun.Deck_Top
            .Height = ds(3)
            .Left = gRun.Deck_XZero - ds(220)
            .Width = BaseDeckForm.PnlDeckBase.Width
            .ColorFillSolid = Skin.DeckGraphics.Deck_WhiteSatin

        End With

        If CommonSettings.ShowGraphics = True Then

            If IsEmpty(GraphicFrontViewObj) = False Then
                For q As Integer = 1 To UBound(GraphicFrontViewObj)
                    If IsNothing(GraphicFrontViewObj(q)) = False Then
                        GraphicFrontViewObj(q).Visible = False
                        GraphicFrontViewObj(q) = Nothing
                    End If
                Next
            End If
            If (IsEmpty(GlobalForms.wrb.FrontViewRacks)) = False Then
                For q As Integer = 0 To UBound(GlobalForms.wrb.FrontViewRacks)
                    If IsNothing(GlobalForms.wrb.FrontViewRacks(q)) = False Then
                        GlobalForms.wrb.FrontViewRacks(q).Visible = False
                        GlobalForms.wrb.FrontViewRacks(q) = Nothing
                    End If
                Next
            End If
        End If


        If (IsEmpty(GlobalForms.wrb.TopViewRack)) = False Then
            For I As Integer = 0 To UBound(GlobalForms.wrb.TopViewRack)
                If IsNothing(GlobalForms.wrb.TopViewRack(I)) = False Then

                    For j As Integer = 0 To GraphicTopViewRunObj(I).Count - 1
                        If IsNothing(GraphicTopViewRunObj(I)(j)) = False Then
                            GraphicTopViewRunObj(I)(j).Visible = False
                            GraphicTopViewRunObj(I)(j) = Nothing
                        End If
                    Next
                    GlobalForms.wrb.TopViewRack(I).Visible = False
                    GlobalForms.wrb.TopViewRack(I) = Nothing
                End If
            Next
        End If

        Dim TopOfRacks As Integer = 2
        Dim GraphicLeft As Integer = 0

        If Not gWFRacks Is Nothing Then

            ' Once racks are known to exist, errors are raised again instead of being skipped.
            On Error GoTo 0
            GlobalForms.wrb.Deck.Text = String.Empty

            If CommonSettings.ShowGraphics = True Then

                ' Deck indices 0 to 15 are racks and 16 to 22 are accessories; both get a top view
                ' below.
                For I As Integer = 0 To 15

                    If RackExists(I, Nothing) Then

                        DrawRack(I)

                    End If
                Next

                For I As Integer = 16 To 22

                    If RackExists(I, Nothing) Then

                        DrawAcc(I)

                    End If
                Next

            End If

            If Reload = False Then WaitDisplay(wr, True, "Creating Deck Display", "....Loading Racks....", Nothing, Nothing, Nothing, Nothing, -1)
            For I As Integer = 0 To 22

                If RackExists(I, Nothing) Then

                    Install_TopViewRack(GlobalForms.wrb, I)

                End If
            Next

            If RacksOnly = False Then

                If Reload = False Then WaitDisplay(wr, True, "Creating Deck Display", "....Loading Tubes.....", Nothing, Nothing, Nothing, Nothing, -1)
                DrawWFTubePositions(False)

            End If

            GlobalForms.wrb.DeckHolder.Refresh()
            GlobalForms.wrb.DeckHolder.Visible = True

            ' True means racks were drawn; False means none are configured and the deck shows the
            ' setup prompt instead.
            Return True
        Else

            GlobalForms.wrb.Deck.Text = "No racks have been configured for this workflow" & vbNewLine & "Press 'Configure Racks' to setup the racks required for his workflow"
            GlobalForms.wrb.DeckHolder.Show()
            Return False

        End If

    End Function

    Public Sub DrawRack(ByVal x As Integer)

        Dim TopOfRacks As Integer = 2
        Dim GraphicLeft As Integer = 0

        ' Each deck position is 55 units wide, e.g. Position 3 starts ds(165) right of the deck
        ' origin.
        GraphicLeft = gRun.Deck_XZero + ds(gWFRacks(x).Position * 55)

        ' The shaker goes in first because its height is needed to lift the rack above it.
        Dim wrb_FrontViewShaker_Height As Single = CSng(InstallShaker(x, GraphicLeft))

        ' The panel and its image are created only once; size and position are worked out again on
        ' every call.
        If IsNothing(FrontViewRacks(x)) Then

            FrontViewRacks(x) = New pnl_SimplePanel

            With FrontViewRacks(x)
                .Parent = Me
                Set_SimplePanel_New(FrontViewRacks(x))

                If Unify(gWFRacks(x).RackClass.Icon) <> "BLANK" Then

                    Dim imgPath As String = ""
                    ' The blank front image is preferred, and the plain front image is used when
                    ' none is found.
                    imgPath = Rack_Image(gWFRacks(x), Images.Rack_View.Front_Blank)
                    If imgPath = "" Then imgPath = Rack_Image(gWFRacks(x), Images.Rack_View.Front)


                    .BackgroundImage = Images.SetBitmap(Images.GetImage(imgPath), rackColorTransparent)
                    .BackgroundImageLayout = ImageLayout.Stretch

                End If

                .BorderShow = False
                .BorderWidth = 0
                .Visible = True
                .BringToFront()

            End With

        End If

        With FrontViewRacks(x)

            .Width = ds(gWFRacks(x).RackClass.MatSpan * 55)
            ' These four classes use the object's default height instead of the class height.
            Dim Rack_Height As Object = ds(gWFRacks(x).RackClass.Height)
            If gWFRacks(x).ClassID = "0010" Or gWFRacks(x).ClassID = "0011" Or
                gWFRacks(x).ClassID = "0012" Or gWFRacks(x).ClassID = "0116" Then

                Rack_Height = ds(gWFRacks(x).DefaultObjectHeight)

            End If

            .Height = Rack_Height
            .Left = GraphicLeft

            ' Short racks get an RFID tag graphic ds(31) high standing on the deck top next to
            ' them.
            If Rack_Height <= ds(31) Then
                If IsNothing(FrontRFID_Tags(x)) = False Then FrontRFID_Tags(x).Dispose()
                FrontRFID_Tags(x) = New pnl_SimplePanel
                With FrontRFID_Tags(x)
                    .Parent = Me
                    .Width = ds(6)
                    .Height = ds(31)
                    .Left = GraphicLeft + sd(2)
                    .Top = gRun.Deck_Top - ds(31)

                    .BackgroundImage = Images.SetBitmap(Images.GetImage(Rack_Image("0000", "RFIDTag_Front.png")), rackColorTransparent)
                    .BackgroundImageLayout = ImageLayout.Stretch
                    .BringToFront()

                End With
            End If
            ' VacReading and ManifoldMode are single fields, so with more than one class 0058 rack
            ' only the last one drawn is updated.
            If gWFRacks(x).ClassID = "0058" Then
                VacReading = New pnl_SimplePanel
                With VacReading
                    .Parent = FrontViewRacks(x)
                    Set_SimplePanel_New(VacReading)
                    .BorderColor = Color.White
                    .BorderWidth = sn(1)
                    .BorderShow = True
                    .Left = sn(7)
                    ' Child panels are sized from the rack panel, so the rack width and height
                    ' must be set before this point.
                    .Width = .Parent.Width - .Left * 2
                    .Height = .Parent.Height * 0.4
                    .Top = sn(5)
                    .BringToFront()
                    .Style = pnl_SimplePanel.eStyle.Vars
                    .AuxSpacePercent = 45
                    .Font = New System.Drawing.Font("ArialNarrow", sn(9), FontStyle.Regular)
                    .ForeColor = Color.White
                    .TextMargin = New Padding(0, sn(2), 0, 0)
                    .TextAlign = ContentAlignment.MiddleRight
                    .AuxText = "Kpa"

                    .AuxFont = New System.Drawing.Font("ArialNarrow", sn(8), FontStyle.Regular)
                    .AuxTextMargin = New Padding(0, sn(2), 0, 0)
                    .AuxTextAlign = ContentAlignment.MiddleRight
                    .AuxForeColor = Color.White
                    ' The vacuum readout stays hidden until DisplayVacuum is called.
                    .Visible = False

                End With

                ManifoldMode = New pnl_SimplePanel
                With ManifoldMode
                    .Parent = FrontViewRacks(x)
                    Set_SimplePanel_New(ManifoldMode)
                    .BorderColor = Color.White
                    .BorderWidth = sn(1)
                    .BorderShow = True

                    .Left = sn(5)
                    .Width = .Parent.Width - .Left * 2

                    .Height = .Parent.Height * 0.35
                    .Top = .Parent.Height - sn(5) - .Height
                    .BringToFront()
                    .Style = pnl_SimplePanel.eStyle.Task
                    .AuxSpacePercent = 0

                    .Font = New System.Drawing.Font("ArialNarrow", sn(8), FontStyle.Regular)
                    .ForeColor = Color.White

                    .TextAlign = ContentAlignment.MiddleCenter
                    .Text = "Waste"
                    .Visible = True
                End With
            End If

            If gWFRacks(x).IsType("TEMPCONTROL", -1, True) = True Then
                ' Each call adds one panel; every panel in the list gets the same temperature
                ' updates.
                RackTempData.Add(New pnl_SimplePanel)

                Dim RackTempDataIndex As Integer = RackTempData.Count - 1

                With RackTempData(RackTempDataIndex)

                    .Parent = FrontViewRacks(x)
                    Set_SimplePanel_New(RackTempData(RackTempDataIndex))
                    .Style = pnl_SimplePanel.eStyle.Task
                    .BorderWidth = sn(0)
                    .BorderShow = False

                    .Left = 2
                    .Top = 2
                    .BringToFront()
                    .Width = .Parent.Width - .Left * 2
                    .Height = .Parent.Height - .Top * 2
                    .AuxSpacePercent = 50

                    .Font = DefaultTempDataFont
                    .ForeColor = Color.Yellow

                    .TextMargin = New Padding(0, 0, 0, 0)
                    .TextAlign = ContentAlignment.MiddleRight
                    .Text = ""

                    .AuxText = ""
                    .AuxFont = DefaultTempDataFont

                    .AuxTextMargin = New Padding(0, 0, 0, 0)
                    .AuxTextAlign = ContentAlignment.MiddleRight

                    .AuxForeColor = Color.Yellow

                    .Visible = True

                End With
            End If

            ' The rack sits on the deck top, raised by any shaker height and lowered by ds(3)
            ' under the cover strip.
            .Top = (gRun.Deck_Top - .Height - wrb_FrontViewShaker_Height + ds(3))

            .Refresh()

        End With

        ' The strip (DisplayRacks makes it as the deck form's) is brought to the front after every
        ' rack so no rack covers it.
        GlobalForms.wrb.coverstrip.BringToFront()

    End Sub

    Public Sub DisplayVacuum(ByVal show As Boolean, ByVal vacuum As Single)
        ' This requires VacReading to exist, which happens only after a class 0058 rack has been
        ' drawn.
        VacReading.Visible = show
        If SPEData.VacManifold.vacIsStable Then
            VacReading.ForeColor = Color.LightGreen
        Else
            VacReading.ForeColor = Color.Orange
        End If
        ' One decimal place, e.g. 12.345 shows as "12.3".
        VacReading.Text = String.Format("{0:0.0}", vacuum)
    End Sub

    Public Sub DisplayManifoldMode(Optional ByVal CollectMode As Integer = -1)

    End Sub


    Public Sub DisplayRackTemp(ByVal temp As Single)

        For Each rackTempPanel As pnl_SimplePanel In RackTempData

            ' A temperature of -1 means no reading and hides the panels.
            If temp = -1 Then
                rackTempPanel.Visible = False
                rackTempPanel.Text = ""
            Else
                rackTempPanel.Visible = True
                ' Two integer digits are always shown, e.g. 5.5 becomes "05.50 °C ".
                rackTempPanel.Text = String.Format("{0:00.00} °C ", temp)

            End If
            rackTempPanel.Refresh()
        Next

    End Sub

    Public Sub DisplayTempData(ByVal Mode As Integer, Optional ByVal data As Object = Nothing)


        For Each rackTempPanel As pnl_SimplePanel In RackTempData


            ' Mode -1 or no data clears the extra text on every panel.
            If Mode = -1 Or IsNothing(data) = True Then
                rackTempPanel.AuxText = ""
            Else
                Select Case Mode
                    Case 0 'RemainingTime
                        data = CInt(data)
                        If data <= 0 Then
                            rackTempPanel.AuxText = ""
                        Else
                            rackTempPanel.AuxFont = DefaultTempDataFont

                            ' Times over 180 seconds are shown in minutes, e.g. 300 gives "5.00
                            ' min"; 180 still shows as "180 sec".
                            If data > 180 Then
                                rackTempPanel.AuxText = String.Format("{0:0.00} min ", data / 60)

                            Else

                                rackTempPanel.AuxText = String.Format("{0} sec ", data)

                            End If
                        End If
                    Case 1 'SetTemp = 1
                        ' CInt rounds to the nearest whole number, so a set point of 37.6 shows as
                        ' "Set 38.00 °C ".
                        data = CInt(data)
                        If data <= 0 Then
                            rackTempPanel.AuxText = ""
                        Else
                            rackTempPanel.AuxFont = New System.Drawing.Font("ArialNarrow", sn(8), FontStyle.Regular)
                            rackTempPanel.AuxText = String.Format("Set {0:00.00} °C ", data)
                        End If
                    Case 2 'TECInstance
                        rackTempPanel.AuxFont = DefaultTempDataFont
                        data = CStr(data)
                        ' The font is sized between sn(6) and sn(8) so the text fits the panel.
                        rackTempPanel.AuxFont = New System.Drawing.Font(DefaultTempDataFont.Name,
                                                                        FontSize_ToFit_Auto(rackTempPanel,
                                                                        CStr(data), sn(6), sn(8), True),
                                                                        DefaultTempDataFont.Style)
                        rackTempPanel.AuxText = String.Format(CStr(data))

                    ' Mode 3 leaves the current text as it is.
                    Case 3
                        'Do nothing
                End Select

            End If
        Next

    End Sub
    Public Sub DisplayHCStable(ByVal stable As Boolean)
        For Each rackTempPanel As pnl_SimplePanel In RackTempData
            If stable = True Then
                rackTempPanel.ForeColor = Color.Green
            Else
                rackTempPanel.ForeColor = Color.Orange
            End If
            rackTempPanel.Refresh()
        Next

    End Sub

    Public Sub WashPumpON(ByVal periSpeed As Integer, ByVal inletSpeed As Integer, ByVal drainSpeed As Integer, ByVal traySpeed As Integer)
        ' A speed of -1000 leaves that indicator unchanged; otherwise any positive speed shows it
        ' and zero or less hides it.
        If inletSpeed <> -1000 Then
            If inletSpeed > 0 Then
                WashIn.Visible = True
            Else
                WashIn.Visible = False
            End If
        End If

        If drainSpeed <> -1000 Then
            If drainSpeed > 0 Then
                WashOut.Visible = True
            Else
                WashOut.Visible = False
            End If
        End If
    End Sub
    Public Sub WashPumpTimer(ByVal periTime As Integer, ByVal washTime As Integer, ByVal drainTime As Integer, ByVal trayTime As Integer)
        ' A positive time is the number of milliseconds until the indicator is hidden; 0 hides it
        ' at once; a negative time changes nothing.
        If washTime > 0 Then
            WashPump_Timer.Interval = washTime
            RemoveHandler WashPump_Timer.Tick, AddressOf WashPumpTimer_Tick
            AddHandler WashPump_Timer.Tick, AddressOf WashPumpTimer_Tick
            WashPump_Timer.Enabled = True
        ElseIf washTime = 0 Then
            WashPump_Timer.Enabled = False
            WashIn.Visible = False
        End If

        If drainTime > 0 Then
            DrainPump_Timer.Interval = drainTime
            RemoveHandler DrainPump_Timer.Tick, AddressOf DrainPumpTimer_Tick
            AddHandler DrainPump_Timer.Tick, AddressOf DrainPumpTimer_Tick
            DrainPump_Timer.Enabled = True
        ElseIf drainTime = 0 Then
            DrainPump_Timer.Enabled = False
            WashOut.Visible = False
        End If

    End Sub
    Private Sub WashPumpTimer_Tick(sender As Object, e As EventArgs)
        ' The timer turns itself off so it fires only once.
        WashPump_Timer.Enabled = False
        ' A run without its screen (Main.RunWorkflowWithOutGraphics) has no pump indicators.
        If WashIn IsNot Nothing Then WashIn.Visible = False
    End Sub
    Private Sub DrainPumpTimer_Tick(sender As Object, e As EventArgs)
        DrainPump_Timer.Enabled = False
        If WashOut IsNot Nothing Then WashOut.Visible = False
    End Sub

    ''' <summary>
    ''' Returns 0 when no vortex mixer is installed at this bay, so the rack then sits straight on
    ''' the deck.
    ''' </summary>
    Private Function InstallShaker(ByVal deckIndex As Integer, ByVal deckPos As Single)
        Dim FrontViewShaker_Height As Single = 0.0

        If AppGlobals.VortexMixer.Graphics.IsInstalledAtBay(deckIndex) Then

            Dim vortexMatSpan = BaseDeckForm.GetVortexMixerMatSpanByBayIndex(deckIndex, 2)
            Dim rackClassId As String = AppGlobals.VortexMixer.GetVortexClassByMatSpan(vortexMatSpan)
            Dim rackClass As DbRackClass = SysData.UofW.RackClasses.GetSingle(rackClassId)

            If IsNothing(FrontViewShaker(deckIndex)) Then

                FrontViewShaker(deckIndex) = New pnl_SimplePanel

                With FrontViewShaker(deckIndex)
                    .Parent = Me
                    Set_SimplePanel_New(FrontViewShaker(deckIndex))

                    If Unify(rackClass.Icon) <> "BLANK" Then

                        Dim img As String = Images.Rack_Image(rackClass, Images.Rack_View.Front)
                        .BackgroundImage = Images.SetBitmap(Images.GetImage(img), rackColorTransparent)
                        .BackgroundImageLayout = ImageLayout.Stretch

                    End If

                    .BorderShow = False
                    .BorderWidth = 0
                    .Visible = True
                    .BringToFront()

                End With

            End If

            Dim overRackOffset As Object = SysData.UofW.Settings.GetSingle("OverRackOffset").Value

            With FrontViewShaker(deckIndex)

                .Width = ds(rackClass.MatSpan * 55)
                ' The shaker height comes from the OverRackOffset setting, not from its rack
                ' class.
                .Height = ds(overRackOffset)
                .Left = deckPos
                ' The shaker stands on the deck top and the rack is drawn on top of it.
                .Top = gRun.Deck_Top - .Height
                .Refresh()
            End With

            FrontViewShaker_Height = FrontViewShaker(deckIndex).Height

        End If

        Return FrontViewShaker_Height

    End Function

    ''' <summary>
    ''' True hides the wash station and False shows it.
    ''' </summary>
    Public Sub Hide_WashStation(ByVal status As Boolean)
        Select Case status
            Case False
                FrontViewWashStation.Visible = True
            Case True
                FrontViewWashStation.Visible = False
        End Select
        FrontViewWashStation.Refresh()
    End Sub

    Public Sub ShowTaskAcc(ByVal taskgroup As Integer, ByVal taskNo As Integer)

        ' If either index is -1, all accessories are hidden.
        If taskgroup = -1 Or taskNo = -1 Then
            ShowAcc(-1)
        Else
            With Declarations.ActiveWorkFlow.TaskGroups(taskgroup).Tasks(taskNo)
                ' ShowAcc hides every accessory before showing one, so only the last call here
                ' stays visible; the wash group checks run last and win.
                If .InputGroupIndex > 0 Then
                    ShowAcc(.InputDeckGroup.CurrentRack.Position)
                End If
                If .AuxGroupIndex > 0 Then
                    ShowAcc(.AuxDeckGroup.CurrentRack.Position)
                End If
                If .OutputGroupIndex > 0 Then
                    ShowAcc(.OutputDeckGroup.CurrentRack.Position)
                End If

                ' The wash source is used before the wash waste group when both are set.
                If Not IsNothing(Commands.CommandBase.WashSource) Then
                    ShowAcc(Commands.CommandBase.WashSource.CurrentRack.Position)
                ElseIf Not IsNothing(Commands.CommandBase.WashWaste) Then
                    ShowAcc(Commands.CommandBase.WashWaste.CurrentRack.Position)
                End If

                ' "> """ is true for any non-empty value.
                If .Variables.Contains(EnumVarName.Wash_Source_Grp) = True AndAlso .Variables.Item(EnumVarName.Wash_Source_Grp).Value > "" Then
                    ' "WASH STATION" means the fixed station, which has no accessory to show.
                    If (.Variables.Item(EnumVarName.Wash_Source_Grp).Value.ToUpper <> "WASH STATION") Then
                        If Not IsNothing(Declarations.ActiveWorkFlow.DeckGroups) Then
                            ' The deck group number is the part of the colon-separated value at
                            ' GetSplit index 1; Convert.ToInt16 throws if that part is not a
                            ' number.
                            Dim DeckGroupNo As Integer = Convert.ToInt16(MyString.GetSplit(1, .Variables.Item(EnumVarName.Wash_Source_Grp).Value, ":"))
                            ShowAcc(Declarations.ActiveWorkFlow.DeckGroups(DeckGroupNo).CurrentRack.Position)
                        End If
                    End If
                ElseIf .Variables.Contains(EnumVarName.Wash_Waste_Grp) = True AndAlso .Variables.Item(EnumVarName.Wash_Waste_Grp).Value > "" Then
                    If Not IsNothing(Declarations.ActiveWorkFlow.DeckGroups) Then
                        Dim DeckGroupNo As Integer = Convert.ToInt16(MyString.GetSplit(1, .Variables.Item(EnumVarName.Wash_Waste_Grp).Value, ":"))
                        ShowAcc(Declarations.ActiveWorkFlow.DeckGroups(DeckGroupNo).CurrentRack.Position)
                    End If
                End If
            End With
        End If

    End Sub

    Public Sub ShowAcc(ByVal AccDeckPos As Integer)
        ' Only positions 16 to 21 are handled: 16 maps to accessory index 1. Any other value
        ' except -1 leaves the display unchanged.
        If AccDeckPos > 15 And AccDeckPos < 22 Then
            AccDeckPos = AccDeckPos - 15
            HideAcc()
            For I As Integer = 0 To 6
                If IsNothing(FrontViewAccs(I)) = False Then
                    If I = AccDeckPos Then
                        FrontViewAccs(I).Visible = True
                        ' An accessory and the wash station share the same front-view area, so
                        ' showing one hides the other.
                        FrontViewWashStation.Visible = False
                        BaseDeckForm.Refresh()

                        Exit Sub
                    End If
                End If
            Next
        ElseIf AccDeckPos = -1 Then
            HideAcc()
            Exit Sub
        End If
    End Sub

    Private Sub HideAcc()
        For i As Integer = 0 To 6

            If IsNothing(FrontViewAccs(i)) = False Then

                FrontViewAccs(i).Visible = False
                ' The wash station comes back only if at least one accessory panel exists.
                FrontViewWashStation.Visible = True
                BaseDeckForm.Refresh()

            End If
        Next
        FrontViewWashStation.BringToFront()
    End Sub

End Class
