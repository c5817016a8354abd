Imports System.Drawing.Drawing2D
Imports daltaRa.Commands
Imports daltaRa.Common
Imports daltaRa.Common.AppGlobals
Imports daltaRa.Database
Imports daltaRa.Data
Imports daltaRa.Tasks.Common
Imports daltaRa.Workflow

Public Class BaseDeckForm
    Public Shared PnlDeck As pnl_SimplePanel
    Public Shared PnlDeckBase As pnl_SimplePanel
    Public pnlDeckBack As pnl_SimplePanel
    Public pnlToolRack As pnl_SimplePanel
    Public pnlDeck_XAxis As pnl_SimplePanel
    Public Deck As pnl_SimplePanel
    Public MatMarker As TableLayoutPanel
    Public DeckHolder As pnl_SimplePanel
    Public Deckframe As pnl_SimplePanel = New pnl_SimplePanel
    Public WashPort As but_TubeButton
    Public WastePort As but_TubeButton
    Public WasteStation As pnl_SimplePanel
    Public pnlWashStation As pnl_SimplePanel
    Public borderwidth As Integer
    Public pnl_TopviewToolRack As pnl_SimplePanel
    Public TopViewTools(gToolStationsSize) As but_TubeButton
    Public TopViewRack(22) As pnl_SimplePanel
    ''' <summary>
    ''' The racks drawn from the front, and the strip that covers the deck's edge under them (the
    ''' run screen draws both).
    ''' </summary>
    Public FrontViewRacks(22) As pnl_SimplePanel
    Public coverstrip As pnl_SimplePanel
    Public PosLabel(16) As pnl_SimplePanel
    Public RunDeckScaling As Single
    Public Shared VortexMsg(VortexMixer.MaxVortexMixers - 1) As pnl_SimplePanel
    Public Shared VortexBay(VortexMixer.MaxVortexMixers - 1) As pnl_SimplePanel
    Public Shared StirrerMsg(2) As pnl_SimplePanel
    Public Shared StirrerBay(16) As pnl_SimplePanel
    Private wf As wfWorkflow = Nothing
    Public but_bat_new As New but_IndentedRound
    Public but_comms_new As New but_IndentedRound
    Public BatteryMeter_new As New Battery_Meter
    Public but_help_new As New but_IndentedRound
    Public but_user_new As New but_IndentedRound


#Region " Implementation "

    Private ToolRack As pnl_SimplePanel
    Private CassettHolder(12) As pnl_SimplePanel
    Private couplingHeight As Integer = rds(23.0F) '.5cm Lightcap (the thickness of the wall)
#End Region

#Region "Window Load/Resize Code"

    Public Sub LoadForm(workflow As wfWorkflow)

        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        Me.WindowState = FormWindowState.Maximized 'here to override dev express limitiation
        wf = workflow
        ' The form starts hidden at opacity 0. The Load handler fades it in.
        Me.Visible = False
        Me.Opacity = 0
        Me.SendToBack()
        Skin.ForceDarkBackground = True

        SetSize_New(Me, False, True, True, True)
        Me.Visible = False

        If CommonSettings.ShowGraphics = True Then
            ' Fits the 1370-unit X-axis bar to the frame width; 685 left after sn(50) gives 0.5.
            ' Every vortex and stirrer size below is multiplied by this factor.
            RunDeckScaling = (Skin.Background.FrameSize_Width - sn(50)) / 1370
            SysTools.RunDeckScaling = RunDeckScaling 'used by scaling while in Tasks >DrawShakeBase()
            ' Without graphics, PnlDeck and its children are never created. DisplayBase,
            ' ShowSamplerBase and the Show...Msg methods use them.
            DrawSamplerBase()
        End If
        ' Passing only a height makes DrawTopViewDeck scale from that height and take 48% of the
        ' primary screen width.
        DrawTopViewDeck(New Drawing.Point((Skin.Background.FramePos_left + sn(5)), (Skin.Background.FramePos_top + sn(35))), -1, sn(220)) 'mylocation, mywidth, myheight
        Me.Refresh()
    End Sub

#End Region

#Region " Public Functions "

    Public Sub DisplayBase()
        PnlDeck.Visible = True
        Deckframe.Visible = True
        Me.Refresh()
    End Sub

    Public Sub DrawSamplerBase()
        PnlDeck = New pnl_SimplePanel
        With PnlDeck
            .Parent = Me
            Set_SimplePanel_New(PnlDeck)
            .BorderShow = False
            .Width = Skin.Background.FrameSize_Width - sn(4)
            .Left = Skin.Background.FramePos_left + sn(2)
            .Height = rds(710)
            .Top = (Skin.Background.FramePos_bottom - sn(30)) - .Height
            .Visible = False
        End With

        PnlDeckBase = New pnl_SimplePanel
        With PnlDeckBase
            .Parent = PnlDeck
            Set_SimplePanel_New(PnlDeckBase)
            .BorderShow = False
            .TextAlign = ContentAlignment.MiddleLeft
            .Height = rds(50)
            ' Base, back panel and X-axis bar are stacked bottom-up, each Top taken from the panel
            ' below. Each Height must be set before its Top.
            .Top = PnlDeck.Height - .Height
            .Width = rds(1110)
            .Left = (PnlDeck.Width - .Width) / 2
            .Corners.All = rds(5)
            .ForeColor = Color.Black
            .ColorFillSolid = Skin.DeckGraphics.Deck_WhiteSatin
            .Visible = True
            .TextAlign = ContentAlignment.MiddleCenter
            .ForeColor = Color.Blue
        End With

        '****************set base heights ******************
        gRun.Deck_Top = PnlDeck.Top + PnlDeckBase.Top
        gRun.Deck_XZero = PnlDeck.Left + PnlDeckBase.Left + rds(220) '.0cm right of the deck

        gRun.CouplingHeight = rds(23.0F)

        pnlDeckBack = New pnl_SimplePanel
        With pnlDeckBack
            .Parent = PnlDeck
            Set_SimplePanel_New(pnlDeckBack)
            .BorderShow = False
            .Height = rds(376)
            .Top = PnlDeckBase.Top - .Height
            .Width = rds(796)
            .Left = (PnlDeck.Width - .Width) / 2
            .ColorFillSolid = Skin.DeckGraphics.Deck_Monument
            .Visible = True
            .SendToBack()
        End With

        pnlDeck_XAxis = New pnl_SimplePanel
        With pnlDeck_XAxis
            .Parent = PnlDeck
            Set_SimplePanel_New(pnlDeck_XAxis)
            .BorderShow = False
            .Height = rds(110)
            .Top = pnlDeckBack.Top - .Height
            .Width = rds(1370)
            .Left = (PnlDeck.Width / 2) - (.Width / 2)
            .ColorFillSolid = DimTheColorByFactor(Skin.DeckGraphics.Deck_WhiteSatin, -20)
            .Corners.All = rds(5)
            .BringToFront()
            .Font = eFont.Font("Arial", 10, FontStyle.Regular)
            .ForeColor = Color.Black
            .TextAlign = ContentAlignment.BottomLeft
        End With

        'if present then draw the base of the vortex mixier
        Dim bayPositionNums As Integer() = VortexMixer.GetInstalledDeckPositions() 'will be empty array for cmouse or if VM is disabled.
        For i As Integer = 0 To VortexMixer.MaxVortexMixers - 1  'draw each mixer
            VortexMsg(i) = Nothing
            VortexMsg(i) = New pnl_SimplePanel
            With VortexMsg(i)
                .Parent = PnlDeckBase
                Set_SimplePanel_New(VortexMsg(i))
                If SystemSettings.pagefactor > 0.89 Then
                    .Font = New Font("Arial", 14)
                ElseIf SystemSettings.pagefactor > 0.79 Then
                    .Font = New Font("Arial", 11)
                ElseIf SystemSettings.pagefactor > 0.64 Then
                    .Font = New Font("Arial", 9)
                Else
                    .Font = New Font("Arial", 7)
                End If
                ' At a factor of 1 the label starts 12 down and its height is the base height less
                ' 18.
                .Top = 12 * RunDeckScaling
                .Height = PnlDeckBase.Height - (CInt(.Top) * 1.5)
                .Text = "...Vortex Mixer..."
                .ForeColor = Color.White
                .ColorFillSolid = GetVortexMixerColor(i)
                .TextMargin = New Padding(sn(5), 0, sn(5), 0)
                .TextAlign = ContentAlignment.MiddleCenter
                .Width = 210 * RunDeckScaling
                ' Labels are 210 wide in 220-unit slots, so mixer 2 starts at 450.
                .Left = (10 + (i * 220)) * RunDeckScaling
                ' A radius of about half the height gives rounded ends.
                .Corners.All = (.Height / 2) - 0.5
                .BringToFront()
                .Visible = False
            End With
            VortexBay(i) = Nothing
            VortexBay(i) = New pnl_SimplePanel
            'get vm spans
            Dim vmpos As Integer = 0
            ' Mixers beyond the installed list get -1. Their span is then the default 2 unless a
            ' Vortex Mix task's output rack is at position -1.
            If (i < bayPositionNums.Count) Then
                vmpos = bayPositionNums(i)
            Else
                vmpos = -1
            End If
            Dim matspan As Integer = GetVortexMixerMatSpanByBayIndex(vmpos, 2)
            ' One mat position is 55 units, so a span of 2 gives a bay 110 wide.
            Dim vmwidth As Integer = matspan * 55
            With VortexBay(i)
                .Parent = PnlDeckBase
                .Height = 10 * RunDeckScaling
                .Width = vmwidth * RunDeckScaling
                .Top = 0
                .Left = (220 + (i * vmwidth)) * RunDeckScaling
                .BackColor = GetVortexMixerColor(i)
                .ColorFillSolid = .BackColor
                .BringToFront()
                .Visible = False
            End With
        Next

        'if present then draw the base of the magnetic stirrers
        For i As Integer = 0 To 1  'draw each stirrer
            StirrerMsg(i) = Nothing
            StirrerMsg(i) = New pnl_SimplePanel
            With StirrerMsg(i)
                .Parent = PnlDeckBase
                Set_SimplePanel_New(StirrerMsg(i))
                If SystemSettings.pagefactor > 0.89 Then
                    .Font = New Font("Arial", 14)
                ElseIf SystemSettings.pagefactor > 0.79 Then
                    .Font = New Font("Arial", 11)
                ElseIf SystemSettings.pagefactor > 0.64 Then
                    .Font = New Font("Arial", 9)
                Else
                    .Font = New Font("Arial", 7)
                End If
                .Top = 12 * RunDeckScaling
                .Height = PnlDeckBase.Height - (CInt(.Top) * 1.5)
                .Text = "...Magnetic Stirrer..."
                .ForeColor = Color.White
                .ColorFillSolid = GetStirrerColor(i)
                .TextMargin = New Padding(sn(5), 0, sn(5), 0)
                .TextAlign = ContentAlignment.MiddleCenter
                .Width = 210 * RunDeckScaling
                ' The extra 660 skips three 220-unit vortex slots, so stirrer 1 starts at 890.
                .Left = (10 + (i * 220) + 660) * RunDeckScaling
                .Corners.All = (.Height / 2) - 0.5
                .BringToFront()
                .Visible = False
            End With
            StirrerBay(i) = Nothing
            StirrerBay(i) = New pnl_SimplePanel
            With StirrerBay(i)
                .Parent = PnlDeckBase
                .Height = 10 * RunDeckScaling
                ' 165 units is three mat positions.
                .Width = 165 * RunDeckScaling
                .Top = 0
                .Left = (220 + (i * 110)) * RunDeckScaling
                .BackColor = GetStirrerColor(i)
                .ColorFillSolid = .BackColor
                .BringToFront()
                .Visible = False
            End With

        Next

        ' 343 units above the base top. This is also the top of the tool rack, which DrawToolRack
        ' builds 343 high on the bottom of pnlDeckBack.
        gRun.ZeroPosition_Z = PnlDeck.Top + PnlDeckBase.Top - rds(343) '34.3cm from base to zero plane
    End Sub


    ''' <summary>
    ''' Returns a boxed Color. Any index other than 0 to 4 gets DarkRed.
    ''' </summary>
    Function GetVortexMixerColor(shakeNum As Integer) As Object
        If shakeNum = 0 Then
            Return Color.LightSeaGreen
        ElseIf shakeNum = 1 Then
            Return Color.MediumBlue
        ElseIf shakeNum = 2 Then
            Return Color.Magenta
        ElseIf shakeNum = 3 Then
            Return Color.Orange
        ElseIf shakeNum = 4 Then
            Return Color.Red
        Else
            Return Color.DarkRed
        End If
    End Function
    ''' <summary>
    ''' Any index other than 0 or 1 gets DarkRed.
    ''' </summary>
    Function GetStirrerColor(stirNumNum As Integer) As Object
        If stirNumNum = 0 Then
            Return Color.Red
        ElseIf stirNumNum = 1 Then
            Return Color.Orange
        Else
            Return Color.DarkRed
        End If
    End Function


    Public Sub ShowStirrerMsg(status As Boolean, rems As Integer, accessoryAddress As Int16, pos As Int16, rpm As Int16)
        Try
            ' accessoryAddress is 1-based, and only addresses 1 and 2 have panels. Any other
            ' address fails here or below, and the Catch writes the error to the console.
            Dim stirrer = StirrerMsg(accessoryAddress - 1)
            If status Then
                ' Whole hours. Minutes are reduced below to the part under an hour, so rems 3725
                ' gives 1, 2 and 5, shown as 01:02:05.
                Dim rh As Integer = rems \ 60 \ 60
                Dim rm As Integer = rems \ 60
                Dim rs As Integer = rems Mod 60
                ' Together with the check below, this is the same as rm Mod 60: 62 becomes 2 and
                ' exactly 60 becomes 0.
                If rm > 60 Then
                    rm = rm Mod 60
                End If
                If rm = 60 Then
                    rm = 0
                End If
                ' A negative rems shows Done and keeps the label up. A value of 0 hides it below.
                If (rems > -1) Then
                    stirrer.Text = String.Format("Stirrer:{3}-{4} ({0:00}:{1:00}:{2:00})", rh, rm, rs, accessoryAddress, rpm)
                Else
                    stirrer.Text = String.Format("Stirrer:{0} Done", accessoryAddress)
                End If
                If rems = 0 Then
                    status = False
                Else
                    ' The label is brought to front only as it appears, so updating a label that
                    ' is already showing leaves the z-order alone.
                    If Not stirrer.Visible Then stirrer.BringToFront()
                End If
                ' Bays start 220 units from the base's left edge and each mat position is 55
                ' units. The result is scaled by the shared factor set in LoadForm.
                StirrerBay(accessoryAddress - 1).Left = ((220) + (pos * 55)) * SysTools.RunDeckScaling
                ' Centres the 210-unit label over the 165-unit bay. At a factor of 1 the label
                ' starts 22.5 units left of the bay.
                stirrer.Left = StirrerBay(accessoryAddress - 1).Left - (stirrer.Width - StirrerBay(accessoryAddress - 1).Width) / 2
            End If
            ' If status is False on entry, the label and bay are hidden and the text is left as it
            ' was.
            stirrer.Visible = status
            StirrerBay(accessoryAddress - 1).Visible = status
            stirrer.Parent.Refresh()
            stirrer = Nothing
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    'rems in seconds
    Public Sub ShowVortexMixerMsg(status As Boolean, Optional rems As Integer = 0, Optional accessoryAddress As Int16 = 0)
        Try
            ' accessoryAddress is 1-based. A bad address is caught and written to the console.
            Dim stirrer = VortexMsg(accessoryAddress - 1)
            Dim bayNum As Integer = VortexMixer.GetBayNumFromAccessoryAddress(accessoryAddress)
            If status Then
                ' Above 300 seconds the time is shown as m:ss, so 301 gives 5:01. At 300 or below
                ' it shows plain seconds.
                If rems > 300 Then
                    Dim rm As Integer = rems \ 60
                    Dim rs As Integer = rems Mod 60
                    stirrer.Text = String.Format("Vortex:{2} ({0}:{1:00})", rm, rs, accessoryAddress)
                ElseIf rems > -1 Then
                    stirrer.Text = String.Format("Vortex:{1} ({0})", rems, accessoryAddress)
                Else
                    stirrer.Text = String.Format("Vortex:{0} Done", accessoryAddress)
                End If
                If rems = 0 Then
                    status = False
                Else
                    If Not stirrer.Visible Then stirrer.BringToFront()
                End If
                ' The bay is moved to the mixer's own bay number and resized to its mat span. Bay
                ' 2 with a span of 3 starts at 220 + 110 and is 165 units wide.
                VortexBay(accessoryAddress - 1).Left = ((220) + (bayNum * 55)) * SysTools.RunDeckScaling
                Dim matSpan As Integer = VortexMixer.GetVortexMatSpanFromPosition_AsInt(bayNum) * 55
                VortexBay(accessoryAddress - 1).Width = matSpan * SysTools.RunDeckScaling
            End If
            stirrer.Visible = status
            VortexBay(accessoryAddress - 1).Visible = status
            stirrer.Parent.Refresh()
            stirrer = Nothing
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub
    Public Sub ShowSamplerBase(Status As Boolean)
        PnlDeck.Visible = Status
        PnlDeckBase.Visible = Status
        pnlDeckBack.Visible = Status
        pnlDeck_XAxis.Visible = Status
    End Sub

    Public Sub DrawTopViewDeck(ByVal MyLocation As Point, Optional ByVal MyWidth As Integer = -1, Optional ByVal MyHeight As Integer = -1)

        Dim TopView_XZero As Integer = 220
        Dim TopView_YZero As Integer = MyLocation.Y

        If (MyLocation = New Point()) Then
            MyLocation = New Point(0, 0)
        End If
        borderwidth = 2

        ' With a width given, the scale is the width over 1000 and the height is recomputed from
        ' 440. DeckScaleFactor is set before the first sd() call in this method.
        If Not (MyWidth = -1) Then
            MyWidth = MyWidth - (borderwidth * 2)
            DeckScaleFactor = (MyWidth / 1000) 'adjust graphics after reducing size of panel
            MyHeight = sd(440)
        Else
            ' With only a height given, 444 less the borders leaves 440 and gives a factor of 1.
            ' If neither is given, DeckScaleFactor is not set and MyWidth stays -1.
            If Not (MyHeight = -1) And MyWidth = -1 Then
                MyHeight = MyHeight - (borderwidth * 2)
                DeckScaleFactor = (MyHeight / 440)

                MyWidth = CInt(Screen.PrimaryScreen.Bounds.Width * 0.48F)
            End If
        End If

        gRun.TopView_XZero = sd(TopView_XZero)

        ' *********************base holder************************
        If IsNothing(Deckframe) Then Deckframe = New pnl_SimplePanel
        With Deckframe
            .Parent = Me
            Set_SimplePanel_New(Deckframe)
            .ColorFillSolid = Color.Black
            .BorderShow = True
            .Corners = New CornersProperty(32)
            .BorderWidth = sn(4)
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.DeckGraphics.Deck_WhiteSatin, Skin.DeckGraphics.Deck_WhiteSatin}, New Single() {0.0F, 1.0F})
            .TextAlign = ContentAlignment.BottomCenter
            .Font = eFont.Font("Calibri", sn(10), FontStyle.Bold)
            .TextMargin = New Padding(0, 0, 0, 2)
            .Visible = False
            .Text = ""
        End With

        With Deckframe
            .Corners = New CornersProperty(0, sd(32), 0, sd(32))
            .Top = TopView_YZero
            .Left = MyLocation.X
            .Width = MyWidth + (borderwidth * 2)
            .Height = MyHeight + (borderwidth * 2)
        End With
        Me.Deckframe.Update()


        ' *********************deck holder************************
        If IsNothing(DeckHolder) Then DeckHolder = New pnl_SimplePanel
        With DeckHolder
            .Parent = Me.Deckframe
            Set_SimplePanel_New(DeckHolder)
            .ColorFillSolid = Color.FromArgb(20, 20, 20)
            .BorderShow = False
            .BorderWidth = 0
            .Visible = True
        End With

        With DeckHolder
            .Corners.All = sd(32)
            .Top = borderwidth
            .Width = sd(1100)
            ' DeckHolder is right-aligned inside the frame's border.
            .Left = Deckframe.Width - .Width - borderwidth
            .Height = Deckframe.Height - (.Top * 2)
        End With

        DeckHolder.BringToFront()
        DeckHolder.Update()


        '*********************Deck************************
        If IsNothing(Deck) Then Deck = New pnl_SimplePanel
        With Deck
            .Parent = DeckHolder
            Set_SimplePanel_New(Deck)
            .ColorFillSolid = Skin.DeckGraphics.Deck_Monument
            .BorderShow = False
            .BorderWidth = 0
            .Corners.All = 0
            .TextAlign = ContentAlignment.MiddleCenter
            .Font = eFont.Font("Calibri", sn(14), FontStyle.Bold)
            .BringToFront()
            .Visible = True
        End With

        With Deck
            ' 880 is 16 mat positions of 55.
            .Size = New Size(sd(880), sd(330)) '330mm X 880mm
            ' The strip from 0 down to Deck.Top above the deck holds the top-view tool rack.
            .Location = New Point(gRun.TopView_XZero, sd(55))
        End With

        '*********************Top Wash Station************************
        If IsNothing(pnlWashStation) Then pnlWashStation = New pnl_SimplePanel
        With pnlWashStation
            .Parent = DeckHolder
            Set_SimplePanel_New(pnlWashStation)
            .BorderWidth = 1
            .BorderShow = True
        End With
        With pnlWashStation
            .Height = sd(40) '40mm i.e. 3.3in diameter
            .Width = sd(40)
            ' Wash_X and Wash_Y give the station's centre measured from the deck origin. Half the
            ' size is taken off to get the corner.
            .Left = gRun.TopView_XZero + sd(daltaRa.Data.SysData.UofW.Settings.GetSingle("Wash_X").SingleValue) - pnlWashStation.Width / 2
            .Top = Deck.Top + sd(daltaRa.Data.SysData.UofW.Settings.GetSingle("Wash_Y").SingleValue) - pnlWashStation.Height / 2
            .BringToFront()

        End With


        If IsNothing(WashPort) Then WashPort = New but_TubeButton
        With WashPort
            .Parent = pnlWashStation
            Set_TubeButton(WashPort)
            .BorderWidth = 0
            .BorderShow = False
            .ColorFillSolid = Color.White
        End With

        With WashPort
            .Height = sd(7) '7mm square
            .Width = sd(7)
            .Left = (pnlWashStation.Width - .Width) / 2
            .Top = (pnlWashStation.Height - .Height) / 2
        End With

        If IsNothing(WastePort) Then WastePort = New but_TubeButton
        With WastePort
            .Parent = pnlWashStation
            Set_TubeButton(WastePort)
            .BorderWidth = 0
            .BorderShow = False
            .ColorFillSolid = Color.White
        End With

        With WastePort
            .Height = sd(7) '7mm square
            .Width = sd(7)
            .Left = (pnlWashStation.Width - .Width) / 2
            ' The waste port sits 10 units below the centred wash port.
            .Top = CInt((pnlWashStation.Height - .Height) / 2) + sd(10)
        End With
        '*********************mat marker positions************************
        If IsNothing(MatMarker) Then
            MatMarker = New TableLayoutPanel

            ' The column width is rounded to whole pixels, so 16 columns may not add up exactly to
            ' sd(880).
            Dim tmpScaleFactor As Integer = sd(55)
            With MatMarker
                .Parent = DeckHolder
                .Dock = DockStyle.None
                .Left = (sd(TopView_XZero))
                .Top = (Deck.Top + Deck.Height + sn(1))
                .Width = sd(880) '16 * Mat_Width
                .Height = DeckHolder.Height - .Top
                .RowCount = 1
                .ColumnCount = 16
                .RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
                For a As Integer = 0 To 15
                    .ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, tmpScaleFactor))
                Next
                .CellBorderStyle = (TableLayoutPanelCellBorderStyle.None)
                .BackColor = Color.Transparent
                .Visible = True
            End With
            For a As Integer = 0 To 15
                PosLabel(a) = New pnl_SimplePanel
                With PosLabel(a)
                    Set_SimplePanel_New(PosLabel(a))
                    .TextAlign = ContentAlignment.MiddleLeft
                    .Font = eFont.Font("Arial", sn(6), FontStyle.Regular)
                    .Text = (a + 1).ToString()
                    MatMarker.Controls.Add(PosLabel(a), a, 0)
                    .Name = "3"
                End With
            Next

        End If

        '*********************Tool rack built including orginal base height************************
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
        gRun.TopView_XZero = sd(TopView_XZero)
        gRun.TopView_YZero = Deck.Top

        '*********************move components to correct z-order************************
        DeckHolder.BringToFront()
        DeckHolder.Update()

        Deckframe.BringToFront()
        Me.ResumeLayout()

    End Sub

    Private Sub DrawToolRack()
        ' Built only once. Later calls reuse the existing holders.
        If pnlToolRack Is Nothing Then
            pnlToolRack = New pnl_SimplePanel
            With pnlToolRack
                .Parent = pnlDeckBack
                Set_SimplePanel_New(pnlToolRack)
                .BorderWidth = 0
                .BorderShow = False
                .Width = pnlDeckBack.Width
                .Left = 0
                .Height = rds(343) 'the tool rack needs to be the same as the base height of the shaker
                .Top = pnlDeckBack.Height - .Height
                .Visible = True
                .ColorFillSolid = Color.Transparent
                .Corners.All = sn(0)
                .BringToFront()
            End With

            ' There are thirteen holders, 0 to 12, matching the thirteen WF_Tools entries. Holder
            ' 0 is the lock.
            For Pos = 0 To 12
                CassettHolder(Pos) = New pnl_SimplePanel
                With CassettHolder(Pos)
                    .Parent = pnlToolRack
                    Button_Settings.Set_Transparent(CassettHolder(Pos))
                    .Top = 0
                    .Height = rds(279)
                    .Width = 38
                    ' Left is worked out from the unscaled width of 38 before either value goes
                    ' through rds, so slots sit 40 units apart starting from 138. Pos 3 gives 138
                    ' + 120 = 258 before scaling.
                    .Left = 138 + ((CassettHolder(Pos).Width + 2) * Pos)
                    .Width = rds(.Width)
                    .Left = rds(.Left)
                    .Visible = True
                    .BorderWidth = 0
                    .BorderShow = False
                    .ColorFillSolid = Color.Transparent
                    .Corners.All = sn(5)
                    .BorderColor = Color.White
                    .TextMargin = New Padding(0, sn(7), 0, 0)
                    .TextAlign = ContentAlignment.TopCenter
                    .Font = eFont.Font("Wingdings", sn(13), FontStyle.Regular)
                    .BringToFront()
                    .BackgroundImageLayout = ImageLayout.Zoom
                End With
            Next
        End If
    End Sub

    Private Sub DrawTools(index As Integer, Optional ByVal toolclass As String = "#", Optional dimTools As Boolean = False)
        ' "#" means the class is looked up from WF_Tools. A tool whose park position is below 0
        ' then draws as an empty cassette.
        If toolclass = "#" Then
            Dim parkPos As Integer = Declarations.WF_Tools(index).ParkPosition
            If parkPos > -1 Then
                toolclass = Declarations.WF_Tools(index).ToolClassID
            Else
                toolclass = ""
            End If
        End If
        ' Slot 0 is the lock position. It always shows the lock image at 179 high, whatever
        ' toolclass is passed.
        If index = 0 Then
            If Not dimTools Then
                CassettHolder(0).BackgroundImage = Images.GetToolImage("XCHANGE Lock")
            Else
                CassettHolder(0).BackgroundImage = Images.SetImageOpacity(Images.GetToolImage("XCHANGE Lock"), 0.4F)
            End If
            CassettHolder(0).Height = rds(179)
            CassettHolder(0).Top = rds(0)
        Else
            If toolclass = "" Then
                If Not dimTools Then
                    CassettHolder(index).BackgroundImage = Images.GetToolImage("Tool cassette")
                Else
                    CassettHolder(index).BackgroundImage = Images.SetImageOpacity(Images.GetToolImage("Tool cassette"), 0.4F)
                End If
                CassettHolder(index).Height = rds(279)
                CassettHolder(index).Top = rds(0)
            Else
                ' The tool picture is painted into this image before it is assigned, so dimming
                ' applies to cassette and tool together.
                Dim backImage As Image = Images.GetToolImage("Tool cassette")
                Dim parkPos As Integer = Declarations.WF_Tools(index).ParkPosition
                ' A cassette whose park position matches the active tool is left empty, because
                ' that tool is on the arm rather than in the rack.
                If IsNothing(Commands.CommandBase.ActiveTool) OrElse Not parkPos = Commands.CommandBase.ActiveTool.ParkPosition Then 'there is a tool in the carrier position i.e. must not get the active tool that is been unscanned.
                    Dim g As Graphics = Graphics.FromImage(backImage)
                    Dim toolCassette = Declarations.WF_Tools(index).ToolClass
                    Dim bmp1 As New Bitmap(Images.GetToolImage(toolCassette.Icon))
                    If Not IsNothing(g) Then
                        ' Maps the 38-unit cassette width onto the image's pixels.
                        Dim scalefactor As Single = backImage.Width / 38
                        Dim scalefactor2 As Single = (backImage.Width) / bmp1.Width
                        Dim pictureboxheight = bmp1.Height * scalefactor2
                        Dim toolLength = toolCassette.ToolLength
                        Dim Needlelength = toolCassette.NeedleLength
                        ' Icon names must contain an underscore. The second underscore-separated
                        ' segment is read as a tool class ID, and a name without an underscore
                        ' throws here.
                        Dim toolClasssIdFromIcon = toolCassette.Icon.Split("_"c)(1)
                        If Not toolCassette.ToolClassID = toolClasssIdFromIcon Then
                            ' When the icon belongs to another tool class, that class's lengths
                            ' are used. They are cached on the holder as "toolLength:needleLength"
                            ' on first use and read back from there afterwards.
                            If CStr(CassettHolder(index)(0)) = "" Then
                                CassettHolder(index)(0) = String.Format("{0}:{1}", daltaRa.Data.SysData.UofW.ToolClasses.GetSingle(toolClasssIdFromIcon).ToolLength, daltaRa.Data.SysData.UofW.ToolClasses.GetSingle(toolClasssIdFromIcon).NeedleLength)
                            End If
                            toolLength = SysTools.GetSplit(0, CStr(CassettHolder(index)(0)), ":", False)
                            Needlelength = SysTools.GetSplit(1, CStr(CassettHolder(index)(0)), ":", False)
                        End If

                        ' The tool is drawn 2 units in and 35 wide on the 38-unit cassette, with a
                        ' height of tool length plus needle length plus 23, the coupling height
                        ' used in this class. A 76 px image gives a factor of 2, so a tool of 100
                        ' plus a needle of 50 is drawn at x 4, 70 wide and 346 high.
                        g.DrawImage(bmp1, CInt(scalefactor * 2.0), 0, CInt(scalefactor * 35), CInt(scalefactor * (toolLength + Needlelength + 23)))
                    End If
                    bmp1.Dispose()
                    g.Dispose()
                End If
                If Not dimTools Then
                    CassettHolder(index).BackgroundImage = backImage
                Else
                    CassettHolder(index).BackgroundImage = Images.SetImageOpacity(backImage, 0.4F)
                End If

            End If
        End If

    End Sub

    Public Sub Load_WFTools(withLock As Boolean, scannedTools As Boolean)
        '***Other screen settings
        Dim tool_top As Single = rds(90.0F)
        Dim tool_heigh As Integer = rds(40.0F)
        Dim tool_center As Single = sd(90)
        Dim notool_center As Integer = 40
        Dim tool_size As Integer = rds(25)
        Dim blnShowLock As Boolean = False

        Dim pnlToolLeft As Integer = (pnlDeckBack.Width - rds(520)) / 2
        Dim Deck17Left As Integer = pnlToolLeft + (tool_heigh / 2)

        'draw the top tool rack
        DrawToolRack()

        'draw the tools
        Declarations.WF_Tools.Clear()
        For i As Integer = 0 To 12
            Declarations.WF_Tools.Add(New DbTool)
        Next

        If Not scannedTools Then
            'get all tools in the workflow
            Dim parkPos As Integer = 0
            Dim tool As DbTool = Nothing
            Dim maxTaskGroupNum As Integer = ActiveWorkFlow.TaskGroups.Count - 1
            ' Park positions are handed out from 1 in the order tools first appear across task
            ' groups and tasks. Index 0 stays free for the lock.
            For j As Integer = 0 To maxTaskGroupNum
                Dim wftg As wfTaskGroup = ActiveWorkFlow.TaskGroups(j)
                Dim maxTaskNum As Integer = wftg.Tasks.Count - 1
                For i As Integer = 0 To maxTaskNum
                    Dim wfts As wfTaskBase = wftg.Tasks(i)
                    Dim toolSerialNo As String = wfts.ToolSerialNo
                    If toolSerialNo <> "" Then
                        tool = SysData.UofW.Tools.GetSingle(toolSerialNo, False)
                        If Not Declarations.WF_Tools.Contains(tool) Then
                            parkPos += 1
                            tool.ParkPosition = parkPos
                            ' Each tool is stored at the index equal to its park position.
                            ' DisEngageTool and DisplayTool rely on this when they treat an index
                            ' as a slot.
                            Declarations.WF_Tools(parkPos) = tool
                        End If
                    End If
                Next
            Next

            ' The barcode gripper takes the next slot after the workflow tools.
            If RunCommands.BarcodeGripperRequired(ActiveWorkFlow) Then
                tool = RunCommands.GetBarcodeGripperTool(ActiveWorkFlow)
                If Not Declarations.WF_Tools.Contains(tool) Then
                    parkPos += 1
                    tool.ParkPosition = parkPos
                    Declarations.WF_Tools(parkPos) = tool
                End If
            End If
        ElseIf scannedTools Then
            Dim tRepository As DbToolRepository = SysData.UofW.Tools
            Dim tList As List(Of DbTool) = tRepository.GetAll().ToList()
            For Each t As DbTool In tList
                ' Scanned tools keep the park position stored with them. A position of 0 or below
                ' is not placed.
                If t.ParkPosition > 0 Then
                    Declarations.WF_Tools(t.ParkPosition) = t
                End If
            Next
        End If

        blnShowLock = withLock
        'draw all of the un"moved" tools.
        For i As Integer = 0 To Declarations.WF_Tools.Count - 1
            Dim parkPos As Integer = Declarations.WF_Tools(i).ParkPosition
            ' A tool with no park position shows an empty cassette. Its top-view button is hidden
            ' and dropped, so a later call creates a new one.
            If parkPos < 0 Then
                DrawTools(i, "", False)
                If Not IsNothing(TopViewTools(i)) Then
                    TopViewTools(i).Visible = False
                    TopViewTools(i) = Nothing
                End If
            Else
                DrawTools(i, Declarations.WF_Tools(i).ToolClassID, False)
                ' Colour and Tag are set only when the button is first created. Later calls only
                ' move and resize it.
                If IsNothing(TopViewTools(parkPos)) Then
                    TopViewTools(parkPos) = New but_TubeButton
                    With TopViewTools(parkPos)
                        .Parent = pnl_TopviewToolRack
                        Set_TubeButton(TopViewTools(parkPos))
                        .Tag = i
                        .Visible = True
                        .ColorFillSolid = Color.FromName(Declarations.WF_Tools(i).ToolClass.Color)
                        .BringToFront()
                    End With
                End If
                With TopViewTools(parkPos)
                    ' Left uses the unscaled width of 20 before Width is scaled, so button centres
                    ' are 40 units apart. parkPos 3 gives 120 - 10 = 110, then sd(110) past
                    ' tool_center.
                    .Width = 20 'updated to 5mm
                    .Left = parkPos * notool_center - ((.Width) / 2)
                    .Width = sd(.Width)
                    .Height = .Width
                    .Left = tool_center + sd(.Left)
                    ' Centred 31 units above the deck's top edge.
                    .Top = CInt(Deck.Top - sd(Math.Abs(-31.0F)) - (.Height) / 2)
                End With
            End If
        Next


        ' The lock button sits at park position 0, centred on tool_center.
        If blnShowLock Then
            If IsNothing(TopViewTools(0)) Then
                TopViewTools(0) = New but_TubeButton
                With TopViewTools(0)
                    .Parent = pnl_TopviewToolRack
                    Set_TubeButton(TopViewTools(0))
                    .Tag = 0
                    .Visible = True
                    .ColorFillSolid = Color.Transparent
                    .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0F, 1.0F})
                    .Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)
                    .TextAlign = ContentAlignment.MiddleCenter
                    .TextMargin = New Padding(0, 0, 0, 0)
                    .Text = "X"
                    .BringToFront()
                End With
            End If

            With TopViewTools(0)
                .Height = sd(20) 'updated to 5mm
                .Width = .Height
                .Left = tool_center - (.Width) / 2
                .Top = CInt(Deck.Top - sd(Math.Abs(-31.0F)) - (.Height) / 2)
            End With
        End If

        pnlToolRack.Refresh()
    End Sub

    ''' <summary>
    ''' toolPos serves both as a WF_Tools index and as a top-view slot. The class colour is restored
    ''' after EngageTool darkened it.
    ''' </summary>
    Public Sub DisEngageTool(toolPos As Integer)
        DisplayTool(True, toolPos)
        If Not IsNothing(TopViewTools(toolPos)) Then
            TopViewTools(toolPos).ColorFillSolid = Color.FromName(Declarations.WF_Tools(toolPos).ToolClass.Color)
        End If
    End Sub
    ''' <summary>
    ''' While a tool is held, its cassette is drawn empty and its top-view button goes near-black. A
    ''' tool with no park position changes nothing, and errors are swallowed.
    ''' </summary>
    Public Sub EngageTool(tool As DbTool)
        Try
            If tool.ParkPosition > -1 Then
                DisplayTool(False, tool.ParkPosition)
                If Not IsNothing(TopViewTools(tool.ParkPosition)) Then
                    TopViewTools(tool.ParkPosition).ColorFillSolid = Color.FromArgb(10, 10, 10)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' -1 means starting from 0 or ending at gToolStationsSize. An end past gToolStationsSize draws
    ''' nothing. The first failing redraw ends the loop silently.
    ''' </summary>
    Public Sub DimTools(status As Boolean, Optional start_index As Integer = -1, Optional end_index As Integer = -1)
        Try
            Dim start_num As Integer
            If start_index = -1 Then
                start_num = 0
            Else
                start_num = start_index
            End If

            Dim end_num As Integer
            If end_index = -1 Then
                end_num = gToolStationsSize
            ElseIf end_index <= gToolStationsSize Then
                end_num = end_index
            Else
                Exit Sub
            End If

            For t As Integer = start_num To end_num
                DrawTools(t, "#", status)
            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A negative index is ignored, and draw errors are swallowed.
    ''' </summary>
    Public Sub DisplayTool(ShowTool As Boolean, toolindex As Integer)
        Try
            If toolindex > -1 Then
                If ShowTool Then
                    DrawTools(toolindex, Declarations.WF_Tools(toolindex).ToolClassID, False)
                Else
                    DrawTools(toolindex, "", False)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " Private Functions "
    Private Sub BaseDeckForm_Load(sender As [Object], e As System.EventArgs) Handles Me.Load
        SetPos(Me)
        Me.Show()
        Me.BringToFront()
        fade_in(Me, 0)
        Me.Update()
    End Sub

    ''' <summary>
    ''' Returns the span of the first matching Vortex Mix task whose output rack sits at bayIndex.
    ''' If nothing matches or any lookup fails, it returns defaultMatSpanWhenNotInWF.
    ''' </summary>
    Public Function GetVortexMixerMatSpanByBayIndex(bayIndex As Integer, Optional defaultMatSpanWhenNotInWF As Integer = 2) As Integer

        Dim spanSize As String = ""
        Dim startTaskgroupIndex As Integer = 0, endTaskGroupIndex As Integer = 0, startTaskIndex As Integer = 0, endTaskIndex As Integer = -1
        Dim matSpan = defaultMatSpanWhenNotInWF
        Dim foundTask = False
        ' A missing variable or rack ends in the Catch and returns the default span.
        Try
            endTaskGroupIndex = ActiveWorkFlow.TaskGroups.Count - 1

            For tgIndex As Integer = startTaskgroupIndex To endTaskGroupIndex
                If IsNothing(ActiveWorkFlow.TaskGroups(tgIndex)) Then Continue For
                ' Every task of each task group is checked in order.
                endTaskIndex = ActiveWorkFlow.TaskGroups(tgIndex).Tasks.Count - 1
                For taskIndex As Integer = startTaskIndex To endTaskIndex
                    ' AndAlso binds tighter than OrElse. A task matches on BaseName "Vortex Mix"
                    ' alone, or on a DEVICENAME variable whose value is "Vortex Mix".
                    foundTask = ActiveWorkFlow.TaskGroups(tgIndex).Tasks(taskIndex).BaseName = "Vortex Mix" _
                    OrElse ActiveWorkFlow.TaskGroups(tgIndex).Tasks(taskIndex).Variables.Contains(Common.EnumVarName.DEVICENAME) _
                    AndAlso ActiveWorkFlow.TaskGroups(tgIndex).Tasks(taskIndex).Variables(Common.EnumVarName.DEVICENAME).Value = "Vortex Mix"

                    If foundTask _
                   AndAlso ActiveWorkFlow.TaskGroups(tgIndex).Tasks(taskIndex).OutputDeckGroup.CurrentRack.Position = bayIndex Then

                        spanSize = ActiveWorkFlow.TaskGroups(tgIndex).Tasks(taskIndex).Variables.GetSingle(EnumVarName.SpanSize.ToString).Value
                        ' Only the text before the first space is parsed, so a SpanSize starting
                        ' "3 " gives 3. A non-numeric token throws, and the Catch then returns the
                        ' default span.
                        matSpan = Convert.ToInt16(spanSize.Split(" "c)(0))
                        Return matSpan
                    End If
                Next
            Next
        Catch
            Return matSpan
        End Try
        'can come here if the Variable is not available
        Return matSpan
    End Function
#End Region
End Class
