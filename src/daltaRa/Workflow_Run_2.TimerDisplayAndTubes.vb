Partial Class Workflow_Run_2
    Inherits System.Windows.Forms.Form
    Implements Common.Interfaces_C.iDS, Interfaces_VB.iFormDisplay_New, Common.Interfaces_C.iShowConnect

#Region "IC-1"

#End Region

    Private Sub DrawTimers_2()
        pnl_ElapsedTime = New pnl_SimplePanel

        With pnl_ElapsedTime
            .Parent = pnlRunControlFrame

            Set_DataPanel_V_New(pnl_ElapsedTime, Color.Transparent)
            .AuxSpacePercent = 65

            .BorderShow = True
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.Orange, Skin.Orange}, New Single() {0.0F, 1.0F})
            .BorderWidth = sn(2)
            .Corners.All = sn(7)
            .Font = eFont.Font("Arial", sn(7), FontStyle.Regular)
            .AuxFont = eFont.Font("Arial", sn(15), FontStyle.Regular)
            .ForeColor = Skin.LightestWhite
            .AuxForeColor = Skin.LightestWhite

            .Name = "Time Panel"
            .Text = "Elapsed Time"
            .AuxText = "00:00:00"
            .BringToFront()
            .Top = sn(10)
            ' The panel is twice the width of "00:00:00" in the large aux font, plus a 10-unit
            ' margin.
            .Width = GetTextWidth("00:00:00", pnl_ElapsedTime, .AuxFont) * 2 + sn(10)
            .Height = sn(35)

            ' Centres the panel horizontally in the run control frame, nudged 2 units left.
            .Left = (pnlRunControlFrame.Width - .Width) / 2 - sn(2)

            .Visible = True

        End With

        ' The remaining-time panel copies the elapsed panel's geometry, so the elapsed panel must
        ' be set up first.
        pnl_RemainTime = New pnl_SimplePanel

        With pnl_RemainTime
            .Parent = pnlRunControlFrame

            Set_DataPanel_V_New(pnl_RemainTime, Color.Transparent)
            .AuxSpacePercent = 65

            .BorderShow = True
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.Orange, Skin.Orange}, New Single() {0.0F, 1.0F})
            .BorderWidth = sn(2)
            .Corners.All = sn(7)
            .Font = eFont.Font("Arial", sn(7), FontStyle.Regular)
            .AuxFont = eFont.Font("Arial", sn(15), FontStyle.Regular)
            .ForeColor = Skin.LightestWhite
            .AuxForeColor = Skin.LightestWhite

            .Name = "rem time"
            .Text = "Estimated Remaining Time ±10%"
            .AuxText = "00:00:00"
            .BringToFront()
            .Top = pnl_ElapsedTime.Top + pnl_ElapsedTime.Height + sn(2)
            .Left = pnl_ElapsedTime.Left
            .Width = pnl_ElapsedTime.Width
            .Height = pnl_ElapsedTime.Height

            .Visible = True

        End With

        pnl_FinishTime = New pnl_SimplePanel

        With pnl_FinishTime
            .Parent = pnlRunControlFrame

            Set_DataPanel_V_New(pnl_FinishTime)
            .AuxSpacePercent = 65

            .BorderShow = False
            .BorderWidth = 0
            .Corners.All = sn(5)
            .Font = eFont.Font("Arial", sn(7), FontStyle.Regular)
            .AuxFont = eFont.Font("Arial", sn(15), FontStyle.Regular)
            .ForeColor = Skin.LightestWhite
            .AuxForeColor = Skin.LightestWhite

            .Name = "finish time"
            .Text = "estimated end time"
            .AuxText = "00:00:00:"
            .BringToFront()
            .Top = pnl_ElapsedTime.Top + pnl_ElapsedTime.Height + sn(3)
            .Left = pnl_ElapsedTime.Left
            ' The finish-time panel is created with zero size and kept hidden.
            .Width = pnl_ElapsedTime.Width * 0
            .Height = pnl_ElapsedTime.Height * 0

            .Visible = False

        End With

    End Sub

    Private Sub ResetTimerDisplay(Optional ByVal resetAll As Boolean = False)

        ' While paused, the elapsed time stays on screen instead of being reset.
        If m_workflowController.State <> Common.EnumRunState.Paused Then

            If Not IsNothing(pnl_ElapsedTime) Then
                pnl_ElapsedTime.AuxText = "00:00:00"
            End If

        End If

    End Sub

    Public Sub DisplayPauseTimer(ByVal display As Boolean, Optional ByVal remSec As Integer = 0)

        If CommonSettings.Write_To_Console Then
            Console.WriteLine("====================================================")
            Console.WriteLine($"{display}-{remSec}")
        End If

        ' With display on, a positive remSec shows the countdown and 0 hides it. A negative value
        ' leaves visibility unchanged but still refreshes.
        If display = True Then
            If remSec > 0 Then

                pnlTimer.BringToFront()
                pnlTimer.Visible = True

                pnlRemTime.BringToFront()
                pnlRemTime.Visible = True

                ' Three or more digits use a smaller regular font so the value fits. One or two
                ' digits use a larger bold font.
                If remSec > 99 Then
                    pnlRemTime.AuxFont = eFont.Font("Arial Narrow", sn(8.0), FontStyle.Regular)
                Else
                    pnlRemTime.AuxFont = eFont.Font("Arial Narrow", sn(10.0), FontStyle.Bold)
                End If

                pnlRemTime.AuxText = remSec.ToString
            ElseIf remSec = 0 Then
                pnlTimer.Visible = False
                pnlRemTime.Visible = False
            End If

        ElseIf display = False Then
            pnlTimer.Visible = False
            pnlRemTime.Visible = False
        End If
        pnlTimer.Refresh()
        pnlRemTime.Refresh()
        ' The parent is refreshed too, so the area around the hidden panels is repainted.
        pnlTimer.Parent.Refresh()

    End Sub

    Private Sub ResetControls_WF(Optional ByVal Active As Boolean = False)

        Dim isConnected = Sampler.daltaRaSampler.Instance.IsConnected
        ' When disconnected, Start is disabled and no position is requested.
        If Not isConnected Then
            butStart.Enabled = False
            Return
        Else
            If isConnected = (True) Then
                butStart.Enabled = True
                ' The position is requested only once the sampler reports it is connected.
                Sampler.daltaRaSampler.Instance.GetPosition(True)
            End If
        End If

    End Sub

    '************************ BACK BUTTON CLICK ******************************************
    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click

        ' Status is switched off before the form is closed and disposed. After Dispose, only
        ' Main's back button is touched.
        GetStatus_ON(False)
        Me.Hide()
        Me.Close()
        Me.Dispose()
        Main.but_back_new.AuxText = "Exit"

    End Sub

    ''' <summary>
    ''' Redraws every non-null deck group from index 0. Any exception ends the pass silently, so the
    ''' groups after the failing one are left undrawn.
    ''' </summary>
    Public Sub DrawWFTubePositions(Optional ByVal topViewOnly As Boolean = False)

        Try

            For G = 0 To ActiveWorkFlow.DeckGroups.Count - 1

                If Not IsNothing(ActiveWorkFlow.DeckGroups(G)) Then DrawTubes(G, topViewOnly)
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Places one group's tubes, from StartRack/StartPos to EndRack/EndPos, on the top view, and on
    ''' the front view where the rack allows it. Any exception stops the group silently, partway
    ''' through.
    ''' </summary>
    Private Sub DrawTubes(ByVal GroupIndex As Integer, Optional ByVal topViewOnly As Boolean = False)

        Try

            ' pos starts one below StartPos because the loop increments it before use.
            Dim rIndex = ActiveWorkFlow.DeckGroups(GroupIndex).StartRack, pos = ActiveWorkFlow.DeckGroups(GroupIndex).StartPos - 1

            Dim D1X As Integer
            Dim D1Y As Integer

            Dim Old_D1X As Integer = -1
            Dim groupColor = GroupColors.GetGroupColor(GroupIndex)

            Dim rackOffsetX As Integer = CInt(DeckData.gWFRacks(rIndex).RackClass.OffsetX)
            Dim rackOffsetY As Integer = CInt(DeckData.gWFRacks(rIndex).RackClass.OffsetY)
            ' Each rack position adds 55 to a base of 220. Position 3 gives 220 + 165 = 385.
            Dim frontRackLeft As Integer = 220 + (DeckData.gWFRacks(rIndex).Position * 55)

            Dim rackTubeDiameter As Single = DeckData.gWFRacks(rIndex).RackClass.DefaultObjectDiameter

            Dim frontViewIndex As Integer = -1

            Do
                pos = pos + 1

                ' Past the last position, the walk moves to the rack from GetNextRackIndex and
                ' continues at position 0. It stops if there is no next rack (-1) or that rack is
                ' beyond EndRack.
                If pos > DeckData.gWFRacks(rIndex).MaxObjects Then
                    rIndex = GetNextRackIndex(rIndex)

                    If rIndex > ActiveWorkFlow.DeckGroups(GroupIndex).EndRack Or rIndex = -1 Then Exit Do

                    rackOffsetX = CInt(DeckData.gWFRacks(rIndex).RackClass.OffsetX)
                    rackOffsetY = CInt(DeckData.gWFRacks(rIndex).RackClass.OffsetY)
                    frontRackLeft = 220 + (DeckData.gWFRacks(rIndex).Position * 55)
                    rackTubeDiameter = CInt(DeckData.gWFRacks(rIndex).RackClass.DefaultObjectDiameter)
                    pos = 0
                End If

                D1X = CInt(DeckData.gWFRacks(rIndex).Objects(pos).X)
                D1Y = CInt(DeckData.gWFRacks(rIndex).Objects(pos).Y)

                'We don't want to draw these object because we have no px data for them.
                If Not topViewOnly And rIndex <= 15 Then

                    If DeckData.gWFRacks(rIndex).ClassID <> "0010" And
                       DeckData.gWFRacks(rIndex).ClassID <> "0011" And
                                                DeckData.gWFRacks(rIndex).ClassID <> "0012" And
                                                DeckData.gWFRacks(rIndex).ClassID <> "0116" Then

                        ' Only racks with a positive TubeDetectOffset get front-view tubes.
                        If DeckData.gWFRacks(rIndex).RackClass.TubeDetectOffset > 0 Then

                            ' Tubes that share an X with the previous tube would overlap in the
                            ' front view, so only one is drawn per X column.
                            If D1X <> Old_D1X Then

                                Old_D1X = D1X
                                frontViewIndex += 1

                                ReDim Preserve GraphicFrontViewObj(frontViewIndex)
                                GraphicFrontViewObj(frontViewIndex) = New RC_Simple_Button

                                With GraphicFrontViewObj(frontViewIndex)
                                    .Parent = Me

                                    .Visible = True

                                    If DeckData.gWFRacks(rIndex).InstalledSubTool = "" Then
                                        Set_SimpleRunPanel(GraphicFrontViewObj(frontViewIndex))

                                        .BorderShow = True
                                        .BorderWidth = sn(1)

                                        .Height = ds(DeckData.gWFRacks(rIndex).DefaultObjectHeight) - ds(5)

                                        ' Centres the front tube on the object's X inside its
                                        ' rack. With offset 10, X 20 and diameter 8, ds(26) is
                                        ' added to the rack's Left.
                                        .Left = FrontViewRacks(rIndex).Left + ds(rackOffsetX + D1X - (rackTubeDiameter / 2))

                                        .Width = ds(rackTubeDiameter)

                                        .ColorFillSolid = groupColor 'Default Color

                                        ' The tube stands 3 units above the shaker when one is
                                        ' present, otherwise above the deck top.
                                        If Not IsNothing(FrontViewShaker(rIndex)) Then

                                            .Top = FrontViewShaker(rIndex).Top - ds(3) - .Height
                                        Else
                                            .Top = Workflow_Mod.gRun.Deck_Top - ds(3) - .Height
                                        End If

                                        ' Narrow tubes (20 px or less) get square corners.
                                        If .Width > 20 Then
                                            .Corners.All = sn(3)
                                        Else
                                            .Corners.All = 0
                                        End If
                                    Else
                                        Set_Transparent(GraphicFrontViewObj(frontViewIndex))

                                        .Height = CInt(Data.SysData.UofW.SubToolClasses.GetSingle(DeckData.gWFRacks(rIndex).InstalledSubTool).SubToolLength)

                                        Dim subToolInstalledHeight As Single = Data.SysData.UofW.SubToolClasses.GetSingle(DeckData.gWFRacks(rIndex).InstalledSubTool).InstalledHeight

                                        .Width = ds(Data.SysData.UofW.SubToolClasses.GetSingle(DeckData.gWFRacks(rIndex).InstalledSubTool).Diameter)
                                        .Left = FrontViewRacks(rIndex).Left + ds(rackOffsetX + D1X - (Data.SysData.UofW.SubToolClasses.GetSingle(DeckData.gWFRacks(rIndex).InstalledSubTool).Diameter / 2))

                                        Dim subToolImageKey As String = Images.SubTool_Image(Data.SysData.UofW.SubToolClasses.GetSingle(DeckData.gWFRacks(rIndex).InstalledSubTool).SubToolClassID)

                                        .BackgroundImage = SetBitmap(GetImage(subToolImageKey), rackColorTransparent)

                                        ' The installed sub-tool sits above the rack: deck top
                                        ' minus the rack height minus the installed height.
                                        .Top = (Workflow_Mod.gRun.Deck_Top - DeckData.gWFRacks(rIndex).RackClass.Height - subToolInstalledHeight)

                                        .BackgroundImageLayout = ImageLayout.Stretch
                                        .ColorFillSolid = Color.LightGray
                                    End If
                                    .BringToFront()
                                End With

                            End If

                        End If

                    End If

                End If

                Dim tubeFillColor As Color = Nothing
                Dim tubeBorderColor As Color = Nothing
                Dim borderWidth As Integer = 1
                Dim TubeVisible As Boolean = True

                'Default tube colors
                tubeBorderColor = Color.Gray
                borderWidth = 1

                Check_TubeGraphicObject(GraphicTopViewRunObj, rIndex, pos, False)

                ' The old button is hidden and disposed before its slot is replaced, so it no longer
                ' shows on the rack panel.
                GraphicTopViewRunObj(rIndex)(pos).Visible = False
                GraphicTopViewRunObj(rIndex)(pos).Dispose()

                GraphicTopViewRunObj(rIndex)(pos) = Nothing

                GraphicTopViewRunObj(rIndex)(pos) = New but_TubeButton

                With GraphicTopViewRunObj(rIndex)(pos)

                    Set_TubeButton(GraphicTopViewRunObj(rIndex)(pos))

                    ' Tag holds the position here. RedrawTopViewTubes later overwrites it with a
                    ' status string.
                    .Tag = pos

                    .Name = "?"
                    .BorderFillBlend = New DaltaraControlClass(New Color() {groupColor, groupColor}, New Single() {0.0F, 1.0F})

                    .ColorFillSolid = GroupColors.DimTheColor(groupColor)

                    .BorderWidth = borderWidth

                End With

                With GraphicTopViewRunObj(rIndex)(pos)

                    .Parent = GlobalForms.wrb.TopViewRack(rIndex)

                    .Height = sd(rackTubeDiameter)
                    .Width = .Height

                    'Top view rack objects
                    If DeckData.gWFRacks(rIndex).Objects(pos).XYCords IsNot Nothing Then
                        'if this is a tube rack (not a shaker, not a bleach)
                        If rIndex <= 15 Then
                            ' Centres the tube on its object. With offset 10, X 20 and diameter 8,
                            ' Left = sd(26).
                            .Left = sd((rackOffsetX + D1X) - (rackTubeDiameter / 2))
                            .Top = sd((rackOffsetY + D1Y) - (rackTubeDiameter / 2))
                        Else
                            ' Tubes on racks above 15 are shifted right by the whole width of
                            ' their rack panel.
                            .Left = GlobalForms.wrb.TopViewRack(rIndex).Width + sd(rackOffsetX + D1X - (rackTubeDiameter / 2))
                            .Top = sd((rackOffsetY + D1Y) - (rackTubeDiameter / 2))
                        End If
                    End If

                    .Visible = True
                    .BringToFront()

                End With

                ' Keeps the front rack drawn above the front-view tubes just added.
                If Not topViewOnly And rIndex <= 15 Then FrontViewRacks(rIndex).BringToFront()

            Loop Until rIndex = ActiveWorkFlow.DeckGroups(GroupIndex).EndRack And pos = ActiveWorkFlow.DeckGroups(GroupIndex).EndPos

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' -1 redraws every group from index 1 to the last; any other value redraws only that group.
    ''' Null groups are skipped.
    ''' </summary>
    Public Sub RedrawTubegroup(groupIndex As Integer)

        Dim start = 0, last As Integer = 0

        If groupIndex = -1 Then
            start = 1
            last = ActiveWorkFlow.DeckGroups.Count - 1
        Else
            start = groupIndex
            last = groupIndex
        End If

        For i = start To last

            If Not ActiveWorkFlow.DeckGroups(i) Is Nothing Then

                RedrawTopViewTubes(i)

            End If

        Next

    End Sub

    ''' <summary>
    ''' Recolours the existing top-view tubes of one group from their inventory state. No buttons
    ''' are created here.
    ''' </summary>
    Public Sub RedrawTopViewTubes(groupindex As Integer)

        Dim RackIndex = ActiveWorkFlow.DeckGroups(groupindex).StartRack, pos = ActiveWorkFlow.DeckGroups(groupindex).StartPos - 1

        Dim groupColor As Color = GroupColors.GetGroupColor(groupindex)

        'Return value must be -1 not nothing
        If RackIndex = -1 Then Exit Sub

        ' objIndex walks DeckObjects in step with the positions, and it also advances on the pass
        ' that changes rack.
        Dim objIndex = -1

        'Don't want to attempt to check Nil objectS
        If Not IsNothing(DeckData.gWFRacks) Then

            Try

                Do
                    pos = pos + 1
                    objIndex = objIndex + 1

                    If pos > DeckData.gWFRacks(RackIndex).MaxObjects Then

                        RackIndex = GetNextRackIndex(RackIndex)

                        If RackIndex = -1 Then Exit Do

                        If RackIndex > ActiveWorkFlow.DeckGroups(groupindex).EndRack Then Exit Do

                        pos = 0

                    End If

                        ' Stops once the rack has no row of top-view graphics.
                        If RackIndex > GraphicTopViewRunObj.Count - 1 Then Exit Do

                        If Not IsNothing(GraphicTopViewRunObj(RackIndex)(pos)) Then

                            With GraphicTopViewRunObj(RackIndex)(pos)

                                If ActiveWorkFlow.DeckGroups(groupindex).DeckObjects(objIndex).ObjFound Then

                                    .Visible = True

                                    ' The found marker is a centre dot 30% of the tube width, e.g.
                                    ' 6 px on a 20 px tube.
                                    .CenterDotDiameter = CInt(.Width * 0.3)
                                    .CenterDotColor = GroupColors.GetGroupColor(groupindex)
                                    .BorderWidth = 1
                                    .Tag = "found"

                                    If ActiveWorkFlow.DeckGroups(groupindex).DeckObjects(objIndex).ObjUsed = DeckGroups.EnumObjUsed.Used Then
                                        .Visible = True

                                        'Make the border black to indicate that this tube has been used.
                                        .BorderFillBlend = New DaltaraControlClass({Color.Black, Color.Black}, {0.0F, 1.0F})
                                        .BorderWidth = 1
                                        .ColorFillSolid = GroupColors.GetGroupColor(groupindex)
                                        .Tag = "Used"

                                        .CenterDotDiameter = 0
                                    End If

                                Else
                                    'Let the user know that the graphic tube does not
                                    'correspond to a tube that was detected during the inventory

                                    .BorderFillBlend = New DaltaraControlClass({groupColor, groupColor}, {0.0F, 1.0F})
                                    ' A dimmed fill with no dot marks a tube not found during
                                    ' inventory.
                                    .ColorFillSolid = GroupColors.DimTheColor(groupColor)
                                    .CenterDotDiameter = 0
                                    .BorderWidth = 1
                                    .Tag = "unkown"

                                End If

                                .Visible = True

                            End With

                        End If

                Loop Until RackIndex = ActiveWorkFlow.DeckGroups(groupindex).EndRack And pos = ActiveWorkFlow.DeckGroups(groupindex).EndPos

            Catch
            End Try

        End If

    End Sub

End Class
