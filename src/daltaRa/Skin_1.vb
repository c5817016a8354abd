Public Module Skin_1
    ''' <summary>
    ''' Defaults used by Set_NewVertStripButtton.
    ''' </summary>
    Private b_color As Color = Color.Gold
    Public bg_color As Color = Color.FromArgb(70, 70, 70)
    Private f_color As Color = Color.White
    Dim counter As Integer = 0
    Dim pnlcounter As Integer = 0

    ''' <summary>
    ''' Maps a colour code to a colour. "B" and "G" pick the page-menu blue and green, and both "O"
    ''' and "Y" give orange. Any other string is passed to Color.FromName as a colour name such as
    ''' "Red", with white used if the name is not a known colour or that call throws.
    ''' </summary>
    Private Function ConvertToColor(ByVal myColor As String) As Color
        Dim c As Color
        Select Case myColor
            Case "B"
                c = Skin.PageMenu.Border_Blue
            Case "G"
                c = Skin.PageMenu.Border_Green
            Case "O", "Y"
                c = Skin.PageMenu.Border_Orange
            Case Else
                Try
                    c = Color.FromName(myColor)
                    If Not c.IsKnownColor Then c = Color.White
                Catch ex As Exception
                    c = Color.White
                End Try
        End Select
        Return c
    End Function
    ''' <summary>
    ''' Outlined pill button for the page menu: a transparent fill, with border and text both in the
    ''' colour chosen by myColor.
    ''' </summary>
    Public Sub Set_PageMenuButton_New(ByVal sender As but_SimpleButton, Optional ByVal myColor As String = "B")
        Dim ec As New DaltaraControlClass

        Dim c As Color = ConvertToColor(myColor)

        With sender
            .Padding = New Padding(sn(3), 0, sn(3), 0)
            .Margin = New Padding(4)
            .BorderShow = True
            .BorderWidth = sn(1)
            ' Half the height gives fully rounded ends. The radius comes from the current Height
            ' and is not recalculated if the button is resized later.
            .Corners.All = sn(sender.Height / 2)
            .BorderFillBlend = New DaltaraControlClass(New Color() {c, c}, New Single() {0.0!, 1.0!})
            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.RoyalBlue
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Bold)
            .ForeColor = c

        End With
    End Sub
    ''' <summary>
    ''' Mirrors the but_SimpleButton overload above, except that BorderShow is not set here. Keep
    ''' the two in step when changing the look.
    ''' </summary>
    Public Sub Set_PageMenuButton_New(ByVal sender As but_IndentedRound, Optional ByVal myColor As String = "B")
        Dim ec As New DaltaraControlClass

        Dim c As Color = ConvertToColor(myColor)

        With sender
            .Padding = New Padding(sn(3), 0, sn(3), 0)
            .Margin = New Padding(4)
            .BorderWidth = sn(1)
            .Corners.All = sn(sender.Height / 2)
            .BorderFillBlend = New DaltaraControlClass(New Color() {c, c}, New Single() {0.0!, 1.0!})
            .FillType = but_IndentedRound.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.RoyalBlue
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Bold)
            .ForeColor = c

        End With

    End Sub
    ''' <summary>
    ''' Enables or disables a page menu button and recolours it to match. Nothing here is
    ''' Color.Empty, so only an omitted bordercolor takes a default; Color.Transparent or
    ''' Color.Black passed in are kept.
    ''' </summary>
    Public Sub SetPageMenuButs(ByVal but As but_SimpleButton, ByVal HLstatus As Boolean, Optional ByVal bordercolor As Color = Nothing)
        Select Case HLstatus
            Case True
                With but
                    ' When enabled, the border, highlight line and text all take bordercolor.
                    If bordercolor = Nothing Then bordercolor = Skin.PageMenu.Border_Blue
                    .BorderFillBlend = New DaltaraControlClass(New Color() {bordercolor, bordercolor}, New Single() {0.0!, 1.0!})
                    .ColorFillSolid = Skin.PageMenu.FillColor
                    .HL_LineColor = bordercolor

                    .ForeColor = bordercolor
                    .Enabled = True
                End With

            Case Else
                With but
                    ' When disabled, the default border is DisabledBorder. The text takes
                    ' DisabledForeColor whatever bordercolor is, and the highlight line is hidden.
                    If bordercolor = Nothing Then bordercolor = Skin.PageMenu.DisabledBorder
                    .BorderFillBlend = New DaltaraControlClass(New Color() {bordercolor, bordercolor}, New Single() {0.0!, 1.0!})
                    .ColorFillSolid = Skin.PageMenu.FillColor
                    .HL_LineColor = Color.Transparent
                    .ForeColor = Skin.PageMenu.DisabledForeColor

                    .Enabled = False
                End With

        End Select
    End Sub
    Public Sub Set_pnlDesc_New(ByVal sender As but_Button)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.Scroll
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = 1

            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.DarkGray, Color.DarkGray}, New Single() {0.0!, 1.0!})
            .Corners.All = (sender.Height / 2) - 1

            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .Text = ""
            .AuxText = ""

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextShadowShow = False
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial", sn(10.0), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub
    Public Sub Set_VarsHelpButton_New(ByVal sender As but_SimpleButton)
        Dim ec As New DaltaraControlClass

        With sender
            .Padding = New Padding(0)
            .BorderShow = False
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Horizontal
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Gray, Color.DarkGray, Color.Gray}, New Single() {0.0, 0.170818543!, 1.0})
            .Corners.All = sn(10)

            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.Gold


            .Text = ""
            .AuxText = ""

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial", sn(12.0), FontStyle.Bold)
            .ForeColor = Color.Goldenrod
        End With
    End Sub
    ''' <summary>
    ''' spacer and taskSpacing are split evenly between top and bottom. Integer conversion rounds
    ''' halves to even, so an odd value loses or gains a pixel: spacer 5 gives 2 on each side (total
    ''' 4), and spacer 7 gives 4 on each side (total 8).
    ''' </summary>
    Public Sub Set_ToolListButton(ByVal sender As but_ListButton, ByVal spacer As Integer, ByVal taskSpacing As Integer)

        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Task
            .HLStyle = but_ListButton.eHLStyle.List
            .Padding = New Padding(sn(0), spacer / 2, sn(20), spacer / 2)
            .Margin = New Padding(sn(2), taskSpacing / 2, sn(5), taskSpacing / 2)

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.List.Border, Skin.List.Border}, New Single() {0.0!, 1.0!})
            .Corners.All = (sender.Height / 2) - 0.5

            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Skin.List.Button
            .DisabledTextCol = Skin.DarkGray
            .HLColorClickSolid = Skin.Tools.HLColor

            .LinkLineDirection = ButtonDirection.Right
            .LinkLineWidth = sn(10)
            .LinkLineShow = False
            ' Copies the click colour set above so the highlight line matches Skin.Tools.HLColor;
            ' keep it after that assignment.
            .HL_LineColor = .HLColorClickSolid

            .TextShadowShow = False
            .Text = ""
            .Font = eFont.Font("Calibri", sn(13.0), FontStyle.Bold)
            .ForeColor = Color.White

            .TextMargin = New Padding(0, sn(5), 0, 0)

            .TextAlign = ContentAlignment.MiddleCenter

            .AuxText = ""
            .AuxFont = eFont.Font("Calibri", sn(9.0), FontStyle.Regular)
            .AuxForeColor = Color.LightGray
            .AuxSpacePercent = 50
            .AuxTextMargin = New Padding(sn(2))
            .AuxTextAlign = ContentAlignment.MiddleCenter

            .Aux2Hide = False
            ' Aux2 text is drawn in Webdings, so its characters appear as that font's symbols.
            .Aux2Font = eFont.Font("Webdings", sn(15.0), FontStyle.Regular)
            .Aux2SpacePercent = 10
            .Aux2ForeColor = Color.White
            .Aux2TextAlign = ContentAlignment.MiddleCenter

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit


        End With
    End Sub
    Public Sub Set_ListButton_New(ByVal sender As but_ListButton, Optional ByVal style As but_ListButton.eStyle = but_ListButton.eStyle.Task)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = style
            .HLStyle = but_ListButton.eHLStyle.List
            ' TaskSpacing is split between top and bottom, with the same half-to-even rounding as
            ' in Set_ToolListButton.
            .Padding = New Padding(sn(2), SystemSettings.TaskSpacing / 2, sn(15), SystemSettings.TaskSpacing / 2)
            .Margin = New Padding(sn(2), sn(2), sn(2), sn(2))

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.List.Border, Skin.List.Border}, New Single() {0.0!, 1.0!})
            .Corners.All = (sender.Height / 2) - 0.5

            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Skin.List.Button
            .HLColorClickSolid = Skin.List.HLColor
            .DisabledTextCol = Skin.DarkGray

            .TextShadowShow = False
            .Text = ""
            .Font = eFont.Font("Calibri", sn(13.0), FontStyle.Bold)
            .ForeColor = Color.White

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))

            .AuxText = ""
            .AuxForeColor = Color.LightGray
            .AuxSpacePercent = 30
            .AuxTextMargin = New Padding(sn(2))
            .AuxTextAlign = ContentAlignment.MiddleCenter

            .AuxFont = eFont.Font("Calibri", sn(10.0), FontStyle.Regular)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .TextImageRelation = TextImageRelation.Overlay

        End With
    End Sub
    ''' <summary>
    ''' Applies the full list-button setup, then removes padding and margin. Calling
    ''' Set_ListButton_New after this would bring them back.
    ''' </summary>
    Public Sub Set_SimpleListButton_New(ByVal sender As but_ListButton, Optional ByVal style As but_ListButton.eStyle = but_ListButton.eStyle.Task)
        Set_ListButton_New(sender, style)

        With sender
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0)
        End With
    End Sub
    Public Sub Set_MainMenuButton_New(ByVal sender As but_SimpleButton)
        Dim ec As New DaltaraControlClass

        With sender
            .Style = but_SimpleButton.eStyle.Button
            .HLStyle = but_SimpleButton.eHLStyle.List
            .Padding = New Padding(0)
            .Margin = New Padding(4)

            .BorderShow = False
            .BorderWidth = 0

            .Corners.All = sn(20)

            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = Skin.DarkGray
            .HLColorClickSolid = Color.RoyalBlue
            .TextAlign = ContentAlignment.BottomCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial", sn(11.0), FontStyle.Bold)

            .ForeColor = Color.White

        End With
    End Sub
    ''' <summary>
    ''' An omitted borderColor (Color.Empty) gives a white outline. The text uses the same colour
    ''' and turns white when highlighted.
    ''' </summary>
    Public Sub Set_SimpleButton_New(ByVal sender As but_SimpleButton, Optional ByVal borderColor As Color = Nothing)
        Dim ec As New DaltaraControlClass
        If borderColor = Nothing Then borderColor = Color.White

        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {borderColor, borderColor}, New Single() {0.0!, 1.0!})
            .Corners.All = sn(sender.Height / 2)

            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.RoyalBlue
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Bold)
            .ForeColor = borderColor
            .HLForecolor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' rad defaults to −1, which the overload below reads as a request for a pill shape.
    ''' </summary>
    Public Sub Set_FunctionButton_New(ByVal sender As but_SimpleButton, Optional ByVal rad As Integer = -1)
        Set_FunctionButton_New(sender, rad, Skin.FuncButtons.Border, Skin.FuncButtons.BackColor, Skin.FuncButtons.ForeColor)
    End Sub
    Public Sub Set_FunctionButton_New(ByVal sender As but_SimpleButton, ByVal rad As Integer, ByVal bColor As Color, ByVal bgColor As Color, ByVal fColor As Color)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0, 0, 0, 0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {bColor, bColor}, New Single() {0.0!, 1.0!})
            ' A rad of −1 becomes half the height less half a pixel. Integer conversion rounds
            ' halves to even, so height 30 gives 14.5 → 14 and height 31 gives 15. An explicit rad
            ' above half the height is cut to half the height less one, so height 30 with rad 20
            ' gives 14. Any other value is used as given.
            If rad = -1 Then
                rad = sender.Height / 2 - 0.5
            Else
                If rad > sender.Height / 2 Then
                    rad = sender.Height / 2 - 1
                End If

            End If


            .Corners = New CornersProperty(rad, rad, rad, rad)
            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGray, Color.DarkGray}, New Single() {0.0!, 1.0!})
            .ColorFillSolid = bgColor
            .FillType = but_SimpleButton.eFillType.Solid

            .HLColorClickSolid = Color.RoyalBlue

            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
            .ForeColor = fColor
        End With
    End Sub
    Public Sub Set_HeaderButton_New(ByVal sender As but_SimpleButton, ByVal HPos As StripButPos, ByVal VPos As StripButPos, ByVal rad As Integer)
        Set_NewHeaderButton(sender, HPos, VPos, rad, Skin.FuncButtons.Border, Skin.FuncButtons.BackColor, Skin.FuncButtons.ForeColor)
    End Sub

    Public Sub Set_NewHeaderButton(ByVal sender As but_SimpleButton, ByVal HPos As StripButPos, ByVal VPos As StripButPos, ByVal rad As Integer, ByVal bColor As Color, ByVal bgColor As Color, ByVal fColor As Color)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0, 0, 0, 0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {bColor, bColor}, New Single() {0.0!, 1.0!})

            ' The corners depend on both VPos and HPos. A button in the Vertical_Top row rounds
            ' the opposite corner pair from one in the Vertical_Bottom row. Any other VPos leaves
            ' the corners unchanged.
            If VPos = StripButPos.Vertical_Top Then
                If HPos = StripButPos.SingleHorizontalBut Then .Corners = New CornersProperty(0, 0, rad, rad)
                If HPos = StripButPos.Horizontal_Left Then .Corners = New CornersProperty(0, 0, rad, 0)
                If HPos = StripButPos.Horizontal_Mid Then .Corners = New CornersProperty(0, 0, 0, 0)
                If HPos = StripButPos.Horizontal_Right Then .Corners = New CornersProperty(0, 0, 0, rad)

            ElseIf VPos = StripButPos.Vertical_Bottom Then
                If HPos = StripButPos.SingleHorizontalBut Then .Corners = New CornersProperty(rad, rad, 0, 0)
                If HPos = StripButPos.Horizontal_Left Then .Corners = New CornersProperty(rad, 0, 0, 0)
                If HPos = StripButPos.Horizontal_Mid Then .Corners = New CornersProperty(0, 0, 0, 0)
                If HPos = StripButPos.Horizontal_Right Then .Corners = New CornersProperty(0, rad, 0, 0)
            End If

            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = bgColor

            .HLColorClickSolid = Skin.Green

            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter

            .TextMargin = New Padding(0, sn(5), 0, 0)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial", sn(12), FontStyle.Bold)
            .ForeColor = fColor
        End With
    End Sub
    Public Sub Set_StripButton_New(ByVal sender As but_SimpleButton, ByVal HPos As StripButPos, Optional ByVal rad As Integer = 0)
        Set_StripButton_New(sender, HPos, rad, Skin.FuncButtons.Border, Skin.FuncButtons.BackColor, Skin.FuncButtons.ForeColor)
    End Sub

    ''' <summary>
    ''' Rounds only the outer corners of a button according to its place in a strip, so neighbouring
    ''' buttons meet along square edges. HPos also accepts the vertical positions.
    ''' </summary>
    Public Sub Set_StripButton_New(ByVal sender As but_SimpleButton, ByVal HPos As StripButPos, ByVal rad As Integer, ByVal bColor As Color, ByVal bgColor As Color, ByVal fColor As Color)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderFillBlend = New DaltaraControlClass(New Color() {bColor, bColor}, New Single() {0.0!, 1.0!})
            ' A rad over half the height becomes half the height less half a pixel: height 30 with
            ' rad 20 gives 14.5, stored as 14 after rounding to even.
            If rad > sender.Height / 2 Then rad = sender.Height / 2 - 0.5
            ' Each position rounds its own pair of corners, and Mid buttons, horizontal or
            ' vertical, get none. A position not listed leaves the corners as they were.
            If HPos = StripButPos.SingleHorizontalBut Then .Corners = New CornersProperty(rad, rad, rad, rad)
            If HPos = StripButPos.Horizontal_Left Then .Corners = New CornersProperty(rad, 0, rad, 0)
            If HPos = StripButPos.Horizontal_Mid Or HPos = StripButPos.Vertical_Mid Then .Corners = New CornersProperty(0, 0, 0, 0)
            If HPos = StripButPos.Horizontal_Right Then .Corners = New CornersProperty(0, rad, 0, rad)
            If HPos = StripButPos.Vertical_Top Then .Corners = New CornersProperty(0, 0, rad, rad)
            If HPos = StripButPos.Vertical_Bottom Then .Corners = New CornersProperty(rad, rad, 0, 0)

            .ColorFillSolid = bgColor

            .FillType = but_SimpleButton.eFillType.Solid
            .HLColorClickSolid = Skin.FuncButtons.HLBackColor
            .HLForecolor = Skin.Black

            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.BottomCenter

            .TextMargin = New Padding(sn(1), sn(2), sn(1), sn(2))

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial", sn(12), FontStyle.Regular)
            .ForeColor = fColor
            .AuxSpacePercent = 0
        End With
    End Sub

    ''' <summary>
    ''' Takes the module's b_color, bg_color and f_color. bg_color is Public, so changing it changes
    ''' the fill of buttons styled through here afterwards.
    ''' </summary>
    Public Sub Set_NewVertStripButtton(ByVal sender As but_SimpleButton, ByVal HPos As StripButPos, ByVal rad As Integer)
        Set_NewVertStripButton(sender, HPos, rad, b_color, bg_color, f_color)
    End Sub

    Public Sub Set_NewVertStripButton(ByVal sender As but_SimpleButton, ByVal HPos As StripButPos, ByVal rad As Integer, ByVal bColor As Color, ByVal bgColor As Color, ByVal fColor As Color)
        Dim ec As New DaltaraControlClass

        If IsNothing(bColor) Then bColor = Color.Gold
        If IsNothing(bgColor) Then bgColor = Color.Transparent
        If IsNothing(fColor) Then fColor = Color.White

        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {bColor, bColor}, New Single() {0.0!, 1.0!})

            ' rad is used as given; unlike Set_StripButton_New, there is no clamp to half the
            ' height.
            If HPos = StripButPos.SingleHorizontalBut Then .Corners = New CornersProperty(rad, rad, rad, rad)
            If HPos = StripButPos.Horizontal_Left Then .Corners = New CornersProperty(rad, 0, rad, 0)
            If HPos = StripButPos.Horizontal_Mid Or HPos = StripButPos.Vertical_Mid Then .Corners = New CornersProperty(0, 0, 0, 0)
            If HPos = StripButPos.Horizontal_Right Then .Corners = New CornersProperty(0, rad, 0, rad)
            If HPos = StripButPos.Vertical_Top Then .Corners = New CornersProperty(0, 0, rad, rad)
            If HPos = StripButPos.Vertical_Bottom Then .Corners = New CornersProperty(rad, rad, 0, 0)

            .ColorFillSolid = bgColor
            .FillType = but_SimpleButton.eFillType.Solid
            .HLColorClickSolid = Color.RoyalBlue
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.BottomCenter
            .TextMargin = New Padding(sn(2), sn(2), sn(2), sn(4))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = eFont.Font("Arial", sn(12), FontStyle.Regular)
            .ForeColor = fColor
            .AuxSpacePercent = 0
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0)
        End With
    End Sub
    ''' <summary>
    ''' sender is Object, so these members are bound at run time; an object that lacks any of them
    ''' fails only when this runs.
    ''' </summary>
    Public Sub Set_MenuPanel(ByVal sender As Object)

        With sender
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0
            .Corners.All = sn(1)
            .ColorFillSolid = Color.Transparent

        End With
    End Sub

    Public Sub Set_FileListButton_New(ByVal sender As but_ListButton)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Vars
            .HLStyle = but_ListButton.eHLStyle.List
            .Padding = New Padding(0, 0, 0, 0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.List.Border, Skin.List.Border}, New Single() {0.0!, 1.0!})
            .Corners.All = (sender.Height * 0.5) - 0.5
            .HL_Linepos = but_ListButton.Line_Pos.Left
            .HL_LineWidth = sn(8)
            .HL_VLineGap = sn(12)
            .HL_HLineGap = sn(12)

            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Skin.List.Button
            .DisabledTextCol = Color.Gray

            .HLColorClickSolid = Skin.List.HLColor
            .Text = ""
            .AuxText = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleLeft
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(25), sn(0), sn(0), 0)
            .AuxSpacePercent = 30
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = eFont.Font("Arial", sn(11), FontStyle.Bold)
            .AuxFont = eFont.Font("Arial Narrow", sn(9), FontStyle.Regular)
            .ForeColor = Skin.List.ForeColor
            .AuxForeColor = Skin.List.AuxForeColor
        End With


    End Sub
    Public Sub Set_EditListHeaderButton_New(ByVal sender As but_ListButton)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Vars
            .HLStyle = but_ListButton.eHLStyle.List
            .Padding = New Padding(0)

            .BorderShow = False
            .BorderWidth = 0
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.Editor.ListEditor.ButtonBorder, Skin.Editor.ListEditor.ButtonBorder}, New Single() {0.0!, 1.0!})
            .Corners.All = (sender.Height / 2) - 0.5

            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin.General.DisabledBorder, Skin.General.DisabledBorder}, New Single() {0.0!, 1.0!})

            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClickSolid = Color.Transparent
            .DisabledTextCol = Skin.General.DisabledText

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .TextAlign = ContentAlignment.MiddleCenter

            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))
            .Font = eFont.Font("Arial Narrow", sn(12), FontStyle.Regular)
            .ForeColor = Color.Yellow

            .AuxSpacePercent = 80
            .AuxTextAlign = ContentAlignment.MiddleLeft
            .AuxTextMargin = New Padding(sn(2))
            .AuxFont = eFont.Font("Arial Narrow", sn(12), FontStyle.Regular)
            .AuxForeColor = Skin.List.ForeColor
        End With


    End Sub

    Public Sub Set_EditListButton_New(ByVal sender As but_ListButton)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Button
            .HLStyle = but_ListButton.eHLStyle.List
            .Padding = New Padding(0)

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.Editor.ListEditor.ButtonBorder, Skin.Editor.ListEditor.ButtonBorder}, New Single() {0.0!, 1.0!})
            .Corners.All = (sender.Height / 2) - 0.5

            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin.General.DisabledBorder, Skin.General.DisabledBorder}, New Single() {0.0!, 1.0!})

            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Skin.Editor.ListEditor.Button
            .HLColorClickSolid = Skin.Editor.ListEditor.HLTask
            .DisabledTextCol = Skin.General.DisabledText

            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = eFont.Font("Arial Narrow", sn(12), FontStyle.Regular)
            .ForeColor = Skin.List.ForeColor

        End With
    End Sub
    ''' <summary>
    ''' Omitted colours (Color.Empty) become a white border and the dialog message fill. The left
    ''' corners use a fixed 5, while the right corners scale with sn(30).
    ''' </summary>
    Public Sub Set_DialogPanel(ByVal sender As but_Button, Optional ByVal BorderCol As Color = Nothing, Optional ByVal FillCol As Color = Nothing)
        Dim ec As New DaltaraControlClass
        If BorderCol = Nothing Then BorderCol = Color.White
        If FillCol = Nothing Then FillCol = Skin.Dialog.DialogMessagePanel

        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .Margin = New Padding(0)

            .BorderShow = True
            .BorderWidth = sn(3)

            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {BorderCol, BorderCol}, New Single() {0.0!, 1.0!})

            .Corners.LowerLeft = 5
            .Corners.LowerRight = sn(30)
            .Corners.UpperLeft = 5
            .Corners.UpperRight = sn(30)

            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = FillCol

            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(0)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
            .ForeColor = Color.White

        End With

    End Sub

    ''' <summary>
    ''' Same shape as Set_DialogPanel, with a white border and a fixed grey fill.
    ''' </summary>
    Public Sub Set_HelpPanel(ByVal sender As but_Button)
        Dim ec As New DaltaraControlClass
        Dim c As Color = Color.FromArgb(128, 129, 132)

        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .Margin = New Padding(0)

            .BorderShow = True
            .BorderWidth = sn(3)

            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0!, 1.0!})

            .Corners.LowerLeft = 5
            .Corners.LowerRight = sn(30)
            .Corners.UpperLeft = 5
            .Corners.UpperRight = sn(30)

            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.FromArgb(128, 129, 132)

            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(0)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    Public Sub Set_AccButton_New(ByVal sender As but_ListButton)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Vars
            .HLStyle = but_ListButton.eHLStyle.List
            .Padding = New Padding(sn(3), 0, sn(3), 0)
            .Margin = New Padding(0, 0, 0, 0)

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.List.Border, Skin.List.Border}, New Single() {0.0!, 1.0!})
            .Corners.All = (sender.Height / 2) - 0.5

            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Color.Black

            .HLColorClickSolid = Skin.List.HLColor
            .DisabledTextCol = Skin.DarkGray

            .TextShadowShow = False
            .Text = ""
            .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
            .ForeColor = Color.White

            .TextAlign = ContentAlignment.MiddleLeft
            .TextMargin = New Padding(sn(3), 0, sn(3), 0)


            .AuxText = ""
            .AuxFont = eFont.Font("Arial Narrow", sn(10), FontStyle.Bold)
            .AuxForeColor = Color.White

            .AuxTextAlign = ContentAlignment.MiddleRight
            .AuxTextMargin = New Padding(sn(3), 0, sn(3), 0)

            .AuxSpacePercent = 30

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .TextImageRelation = TextImageRelation.Overlay

        End With

    End Sub
    Public Sub Set_ButFileName_new(ByVal sender As but_Button, ByVal grColor As Color)

        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .Margin = New Padding(0)

            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {grColor, grColor}, New Single() {0.0!, 1.0!})
            .Corners.All = (sender.Height / 2) - 1

            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.Transparent

            .Text = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(0))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Calibri", sn(10), FontStyle.Regular)

        End With

    End Sub
    Public Sub Set_TaskListEditor(ByVal sender As pnl_SimplePanel)

        With sender
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0)

            .BorderShow = False
            .BorderWidth = 0

            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Transparent, Color.Transparent}, New Single() {0.0!, 1.0!})
            .Corners.All = sn(10)

            .ColorFillSolid = Skin.Editor.ListEditor.Panel

            .Font = eFont.Font("Calibri", sn(14), FontStyle.Regular)
            .ForeColor = Color.AliceBlue
            .TextAlign = ContentAlignment.TopCenter
        End With
    End Sub
    Public Sub Set_TaskVarsEditor(ByVal sender As pnl_SimplePanel)

        With sender
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(0)

            .BorderShow = False
            .BorderWidth = 0

            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Transparent, Color.Transparent}, New Single() {0.0!, 1.0!})
            .Corners.All = Skin.Panels.PanelCornerRadius

            .ColorFillSolid = Skin.Editor.VarsEditor.Panel

            .Font = eFont.Font("Calibri", sn(14), FontStyle.Regular)
            .ForeColor = Color.AliceBlue

            .TextAlign = ContentAlignment.TopCenter

        End With
    End Sub

    Public Sub Set_TaskGroup_New(ByVal sender As pnl_SimplePanel, Optional ByVal FillColor As Color = Nothing)

        With sender

            .Padding = New Padding(0)
            .Margin = New Padding(0)

            .BorderShow = False
            .BorderWidth = 0

            ' Half the height of one task row plus its spacing above and below, plus half a pixel.
            ' TasKButHeight 40 with TaskSpacing 6 gives (40 + 12) × 0.5 + 0.5 = 26.5. It depends
            ' on the settings, not on this panel's own height.
            .Corners.All = (SystemSettings.TasKButHeight + 2 * SystemSettings.TaskSpacing) * 0.5 + 0.5
            .HL_Linepos = pnl_SimplePanel.Line_Pos.Bottom
            .HL_LineWidth = sn(2)
            .HL_VLineGap = 0
            ' Uses the radius just set, so this line must stay after the Corners assignment.
            .HL_HLineGap = .Corners.All

            .LinkLineColor = Skin.Editor.TaskGroupLine

            ' Nothing here means Color.Empty, so only an omitted colour selects
            ' Skin.Editor.TaskGroup.
            If FillColor = Nothing Then FillColor = Skin.Editor.TaskGroup
            .ColorFillSolid = FillColor

        End With


    End Sub

    ''' <summary>
    ''' Sets no fill, border or click colour. Those stay as the button already has them, unless the
    ''' highlight call at the end replaces them.
    ''' </summary>
    Public Sub Set_SimpleTaskButton_New(ByVal sender As but_TaskButton)
        Dim ec As New DaltaraControlClass
        With sender

            .Shape = but_TaskButton.eShape.Rectangle
            .Style = but_TaskButton.eStyle.Task
            .HLStyle = but_TaskButton.eHLStyle.List

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .Corners.All = (sender.Height * 0.5 - 0.5)

            .FillType = but_TaskButton.eFillType.Solid

            .DisabledTextCol = Color.FromArgb(100, 100, 100)
            .TextShadowShow = False
            .Text = ""
            .Font = eFont.Font("Arial Narrow", sn(13.0), FontStyle.Bold)
            .ForeColor = Skin.Editor.ForeColor

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(25), sn(2), sn(2), sn(2))

            .AuxText = ""
            .AuxForeColor = Skin.Editor.AuxForeColor
            .AuxFont = eFont.Font("Arial Narrow", sn(10.0), FontStyle.Regular)
            .AuxSpacePercent = 50
            .AuxTextMargin = New Padding(sn(2))
            .AuxTextAlign = ContentAlignment.MiddleCenter

            .Aux2Text = ""
            .Aux2ForeColor = Skin.Editor.AuxForeColor
            .Aux2Font = eFont.Font("Arial Narrow", sn(9.0), FontStyle.Regular)
            .Aux2SpacePercent = 25
            .Aux2TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .Aux2TextAlign = ContentAlignment.BottomCenter

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .TextImageRelation = TextImageRelation.Overlay


            ' With an active edit group (ActiveEditGroup 0 or more), HighLightTaskButton applies
            ' the group-selected fill, border and text colours over those set above. Keep this
            ' call last.
            If ActiveEditGroup > -1 Then Skin.Editor.HighLightTaskButton(sender, True)


        End With
    End Sub

    Public Sub Set_TaskButton_New(ByVal sender As but_TaskButton)
        Dim ec As New DaltaraControlClass

        With sender
            ' Height is set first because the corner radius below is computed from it.
            .Height = SystemSettings.TasKButHeight
            .Width = Editor.ButWidth(1) + Editor.butPadding
            .Left = Editor.ButLeftPos(1)
            .Padding = New Padding(sn(2), 0, Editor.butPadding * 2, 0)
            .Margin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .Shape = but_TaskButton.eShape.Rectangle
            .Style = but_TaskButton.eStyle.Task
            .HLStyle = but_TaskButton.eHLStyle.List

            .LinkLineWidth = sn(10)
            .LinkLineDirection = ButtonDirection.Right
            .LinkLineShow = False
            .LinkLineColor = Skin.Panels.PanelColor

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.Editor.ButtonBorder, Skin.Editor.ButtonBorder}, New Single() {0.0!, 1.0!})
            .Corners.All = (sender.Height * 0.5 - 0.5)

            .FillType = but_TaskButton.eFillType.Solid
            .ColorFillSolid = Skin.Editor.TaskButton

            .HLColorClickSolid = Skin.Editor.TaskButHLColor

            .DisabledTextCol = Color.FromArgb(100, 100, 100)
            .TextShadowShow = False
            .Text = ""
            .Font = eFont.Font("Arial Narrow", sn(13.0), FontStyle.Bold)
            .ForeColor = Skin.Editor.ForeColor

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(25), sn(2), sn(2), sn(2))

            .AuxText = ""
            .AuxForeColor = Skin.Editor.AuxForeColor
            .AuxFont = eFont.Font("Arial Narrow", sn(10.0), FontStyle.Regular)
            .AuxSpacePercent = 50
            .AuxTextMargin = New Padding(sn(2))
            .AuxTextAlign = ContentAlignment.MiddleCenter

            .Aux2Text = ""
            .Aux2ForeColor = Skin.Editor.AuxForeColor
            .Aux2Font = eFont.Font("Arial Narrow", sn(9.0), FontStyle.Regular)
            .Aux2SpacePercent = 27
            .Aux2TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .Aux2TextAlign = ContentAlignment.MiddleCenter

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .TextImageRelation = TextImageRelation.Overlay

            ' Each range is text of the form "low-high": two scaled sizes joined by a hyphen.
            .FontRange = sn(6).ToString & "-" & sn(13).ToString
            .AuxFontRange = sn(4).ToString & "-" & sn(10).ToString
            .Aux2FontRange = sn(5).ToString & "-" & sn(9).ToString

            ' As in Set_SimpleTaskButton_New, this must stay last so the group highlight wins.
            If ActiveEditGroup > -1 Then Skin.Editor.HighLightTaskButton(sender, True)
        End With
    End Sub
    Public Sub Set_SimplePanel_New(ByVal sender As pnl_SimplePanel)
        Dim ec As New DaltaraControlClass

        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Transparent, Color.Transparent}, New Single() {0.0!, 1.0!})
            .Corners.All = 0
            .ColorFillSolid = Color.Transparent

            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            .Font = eFont.Font("Arial", sn(10), FontStyle.Regular)
            .ForeColor = Color.Black
        End With


    End Sub

    Public Sub Set_ListPanel_New(ByVal sender As pnl_SimplePanel, ByVal parentColor As Color)
        Dim ec As New DaltaraControlClass

        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0
            .Corners.All = sn(20)

            .ColorFillSolid = parentColor


            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
            .ForeColor = Color.Black
        End With
    End Sub
    Public Sub Set_CheckListPanel_New(ByVal sender As pnl_SimplePanel, ByVal parentColor As Color)
        Dim ec As New DaltaraControlClass

        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0
            .Corners.All = sn(20)

            .ColorFillSolid = parentColor

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
            .ForeColor = Color.Black
        End With

    End Sub

    ''' <summary>
    ''' Takes border width, blend, radius and colour from the shared Skin.Panels fields, so all
    ''' panels styled here change together when those fields change.
    ''' </summary>
    Public Sub Set_Panel_New(ByVal sender As pnl_SimplePanel)
        Dim ec As New DaltaraControlClass

        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = Skin.Panels.PanelBorderWidth
            .BorderFillBlend = Skin.Panels.PanelBorderBlendLight
            .Corners.All = Skin.Panels.PanelCornerRadius

            .ColorFillSolid = Skin.Panels.PanelColor

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
            .ForeColor = Color.Black

        End With

    End Sub

    Public Sub Set_SelButton_New(ByVal sender As but_ListButton)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Task
            .HLStyle = but_ListButton.eHLStyle.List
            .Padding = New Padding(0)
            .Padding = New Padding(sn(1), sn(1), sn(0), sn(1))

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.Editor.ButtonBorder, Skin.Editor.ButtonBorder}, New Single() {0.0!, 1.0!})

            .FillType = but_ListButton.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Horizontal
            .ColorFillSolid = Color.FromArgb(0, 3, 36)

            ' Transparent for the first 80% across and red from 82%, with a fade in between,
            ' giving a red band along the right edge.
            ec.iColor = New Color() {Color.Transparent, Color.Transparent, Color.Red, Color.Red}
            ec.iPoint = New Single() {0.0, 0.8, 0.82, 1.0}

            .ColorFillBlend = ec

            .FocalPoints.CenterPointX = 1.0
            .FocalPoints.CenterPointY = 1.0
            .FocalPoints.FocusPointX = 0.9729729
            .FocalPoints.FocusPointY = 0.7096774

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, New Single() {0.0!, 0.5!, 1.0!})

            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(1), sn(0), sn(20), sn(0))

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)
            .ForeColor = Skin.Editor.ForeColor
        End With


    End Sub

    Public Sub Set_WFButton_New(ByVal sender As but_ListButton, ByVal groupType As daltaRa.Common.EnumGroupType, Optional ByVal asMsg As Boolean = False)
        Dim ec As New DaltaraControlClass

        ' With asMsg set, Set_WFButtonAsMsg_New does all the styling and none of the settings
        ' below are applied.
        If asMsg Then
            Set_WFButtonAsMsg_New(sender)
            Exit Sub
        End If

        With sender

            ' Each group type sits in its own editor column. A groupType not listed keeps the
            ' button's current size and position.
            Select Case groupType
                Case Common.EnumGroupType.ParallelTask
                    .Height = SystemSettings.TasKButHeight
                    ' A parallel task is indented by butPadding while its right edge stays put.
                    ' Left 100, width 200 and butPadding 10 give left 110 and width 190, with the
                    ' right edge still at 300.
                    .Width = Editor.ButWidth(2) - Editor.butPadding
                    .Left = Editor.ButLeftPos(2) + Editor.butPadding
                    .Padding = New Padding(0, 0, Editor.butPadding, 0)
                    .Margin = New Padding(sn(2))

                Case Common.EnumGroupType.MainTask
                    .Height = SystemSettings.TasKButHeight
                    .Width = Editor.ButWidth(3)
                    .Left = Editor.ButLeftPos(3)
                    .Padding = New Padding(Editor.butPadding, 0, Editor.butPadding, 0)
                    .Margin = New Padding(sn(2))

                Case Common.EnumGroupType.QAMetric
                    .Height = SystemSettings.TasKButHeight
                    .Width = Editor.ButWidth(4)
                    .Left = Editor.ButLeftPos(4)
                    .Padding = New Padding(Editor.butPadding, 0, Editor.butPadding, 0)
                    .Margin = New Padding(sn(2))

            End Select

            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Task
            .HLStyle = but_ListButton.eHLStyle.HLList
            .CanSkipSize = sn(12)
            ' Placed from the current Width and Height, so the size must be set above first. The
            ' marker sits sn(18) in from the right edge, and below the vertical centre by
            ' CanSkipSize less sn(4).
            .CanSkipLocation = New Point(sender.Width - sn(18), sender.Height / 2 + .CanSkipSize - sn(4))

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.Editor.ButtonBorder, Skin.Editor.ButtonBorder}, New Single() {0.0!, 1.0!})
            .Corners.All = (sender.Height * 0.5 + 0.5)

            .FillType = but_ListButton.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.ForwardDiagonal
            .ColorFillSolid = Skin.Editor.TaskButton
            .HLColorClickSolid = Color.RoyalBlue


            ' Only the stop positions are replaced; the colours already in ColorFillBlend stay.
            ' The stops at 0.8 and 0.801 make an almost hard step 80% of the way along the
            ' diagonal.
            .ColorFillBlend.iPoint = New Single() {0.0, 0.8, 0.801, 1.0}
            .ShowFlagColor = True

            .AuxSpacePercent = 0

            .Text = ""
            .AuxText = ""
            .AuxTextAlign = ContentAlignment.TopCenter
            .AuxTextMargin = New Padding(sn(3), sn(0), sn(3), sn(1))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .AuxForeColor = Skin.Editor.AuxForeColor
            .AuxFont = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(3), sn(5), sn(3), 0)
            .ForeColor = Skin.Editor.ForeColor
            .Font = eFont.Font("Arial Narrow", sn(12), FontStyle.Regular)

            .AuthTask = Common.EnumPermission.None
            .FontRange = sn(4).ToString & "-" & sn(12).ToString
            .AuxFontRange = sn(4).ToString & "-" & sn(8).ToString

            If ActiveEditGroup > -1 Then Skin.Editor.HighLightTaskButton(sender, True)
        End With


    End Sub
    ''' <summary>
    ''' sender.Parent must already be a pnl_SimplePanel. With no parent, or a parent of another
    ''' type, the lines below fail.
    ''' </summary>
    Public Sub Set_WFButtonAsMsg_New(ByVal sender As but_ListButton)
        Dim ec As New DaltaraControlClass

        With sender
            .Height = SystemSettings.TasKButHeight
            .Left = Editor.ButLeftPos(2) + Editor.butPadding
            ' Uses the .Left just set, so the width reaches to sn(20) short of the parent's right
            ' edge.
            .Width = sender.Parent.Width - .Left - sn(20)
            .Padding = New Padding(0, 0, Editor.butPadding, 0)
            .Margin = New Padding(sn(2))

            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Panel
            .HLStyle = but_ListButton.eHLStyle.None

            .BorderShow = False
            .BorderWidth = 0
            .FillType = but_ListButton.eFillType.Solid
            ' Copies the parent's fill so the button blends into the panel; with no border and no
            ' highlight, only its text shows.
            .ColorFillSolid = CType(sender.Parent, pnl_SimplePanel).ColorFillSolid

            .AuxSpacePercent = 0

            .Text = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(3), sn(5), sn(3), 0)
            .ForeColor = Skin.Editor.ForeColor
            .Font = eFont.Font("Arial Narrow", sn(12), FontStyle.Regular)

            .AuthTask = Common.EnumPermission.None
            .FontRange = sn(4).ToString & "-" & sn(12).ToString
            .AuxFontRange = sn(4).ToString & "-" & sn(8).ToString

        End With
    End Sub

    Public Sub Set_IndentedButton_New(ByVal sender As but_IndentedRound)
        Dim ec As New DaltaraControlClass

        With sender
            .Padding = New Padding(0)
            .AutoScroll = True
            .Style = but_IndentedRound.eStyle.Normal
            .BorderWidth = sn(1)

            .Corners.All = sn(2)
            .EdgeWidth = sn(2)

            .Corners.All = (sender.Height * 0.5) - 0.5
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.Green, Color.LightGreen}, New Single() {0.0!, 0.5!, 1.0!})

            .Text = ""
            .DisabledTextCol = Skin.LightGray

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
            .ForeColor = Color.Black

        End With
    End Sub
    Public Sub Set_ArrowButton_New(ByVal sender As but_IndentedRound, Optional ByVal ArrowDir As ButtonDirection = ButtonDirection.None)
        Dim ec As New DaltaraControlClass

        With sender
            .Padding = New Padding(0)
            .AutoScroll = True
            .BorderWidth = sn(1)

            .Corners.All = sn(2)
            .EdgeWidth = sn(2)

            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.Green, Color.LightGreen}, New Single() {0.0!, 0.5!, 1.0!})

            ' The Up and Down codes are drawn with the Symbol font set at the end. For ArrowDir
            ' None, the font is Arial and Text is left unchanged.
            Select Case ArrowDir
                Case ButtonDirection.Up
                    .Text = ChrW(217)
                Case ButtonDirection.Down
                    .Text = ChrW(218)
                Case ButtonDirection.Left
                    .Text = "<"
                Case ButtonDirection.Right
                    .Text = ">"
            End Select

            .DisabledTextCol = Skin.LightGray

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit


            If ArrowDir = ButtonDirection.None Then
                .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
                .ForeColor = Color.Black
            Else
                .Font = eFont.Font("Symbol", sn(16), FontStyle.Bold)
                .ForeColor = Skin.LightBlack

            End If
        End With
    End Sub
    Public Sub Set_SysSettingsButton_New(ByVal sender As but_ListButton)
        Dim ec As New DaltaraControlClass

        With sender
            .HLStyle = but_ListButton.eHLStyle.None
            .Style = but_ListButton.eStyle.Vars

            .Margin = New Padding(0, 0, 0, 0)
            .Padding = New Padding(0, 0, 0, 0)
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0#, 1.0#})
            .BorderShow = True
            .BorderWidth = 1
            ' The radius comes from the button's current Height.
            .Corners.All = (.Height / 2) - 0.5
            .ColorFillSolid = Skin.List.Button
            .HLColorClickSolid = Skin.Green

            ' The disabled border uses the same blend as the enabled one, so the border looks the
            ' same when the button is disabled.
            .DisBorderFillBlend = .BorderFillBlend
            .DisabledTextCol = Skin.DisabledColor

            .ForeColor = Color.White

            .TextMargin = New Padding(sn(10), sn(0), sn(0), sn(0))
            .TextAlign = ContentAlignment.MiddleLeft

            .AuxTextMargin = New Padding(sn(0), sn(0), sn(10), sn(0))
            .AuxTextAlign = ContentAlignment.MiddleRight

            .AuxSpacePercent = 25

            .Font = eFont.Font("Arial", sn(12), FontStyle.Regular)
            .AuxFont = eFont.Font("Arial", sn(12), FontStyle.Bold)

            .AuxForeColor = Color.White

        End With
    End Sub


    Public Sub Set_VarsToolButton_New(ByVal Sender As but_ListButton)

        With Sender
            .Style = but_ListButton.eStyle.Task
            .HLStyle = but_ListButton.eHLStyle.Normal

            .Margin = New Padding(0, 0, 0, 0)
            .Padding = New Padding(0, 0, 0, 0)

            .AuthTask = Common.EnumPermission.ManageNotes
            .AuthDisabled = True
            .AuthShowWarn = False

            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.Editor.VarsEditor.ButtonBorder, Skin.Editor.VarsEditor.ButtonBorder}, New Single() {0.0#, 1.0#})

            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin.DarkDisabledColor, Skin.DarkDisabledColor}, New Single() {0.0#, 1.0#})
            .BorderShow = True
            .BorderWidth = sn(2)
            .Corners.All = (.Height / 2) - 0.5
            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Skin.List.Button
            .TextAlign = ContentAlignment.MiddleCenter
            .Font = eFont.Font("Arial", sn(12), FontStyle.Regular)
            .ForeColor = Skin.List.ForeColor

            .AuxSpacePercent = 40
            .AuxTextAlign = ContentAlignment.MiddleCenter
            .AuxFont = eFont.Font("Arial", sn(9), FontStyle.Regular)
            .AuxForeColor = Skin.List.AuxForeColor

            .DisabledTextCol = Skin.List.ForeColor

        End With
    End Sub

    Public Sub Set_PullDownMenu_new(ByVal sender As pnl_PullDownMenu)
        Dim ec As New DaltaraControlClass
        With sender
            .Shape = pnl_PullDownMenu.eShape.Line
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0
            .Corners.All = sn(1)

            .FillType = pnl_PullDownMenu.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .FrameFillType = pnl_PullDownMenu.eFillType.Solid
            .FrameColorFillSolid = Color.Transparent

            .FrameShow = False
            .FrameWidth = 0
            .FrameCorners.All = sn(5)
            .FrameBlend = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0#, 1.0#})
            .FrameShadeType = Drawing2D.LinearGradientMode.Vertical


            .PointerLineWidth = sn(4)
            .PointerLineColor = Skin.LightestWhite

            .Text = ""
            .AuxText = ""

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
            .ForeColor = Color.White

        End With
    End Sub

    Public Sub Set_VarsHeader_New(ByVal Sender As but_ListButton)

        With Sender
            .Style = but_ListButton.eStyle.VarsHeader
            .HLStyle = but_ListButton.eHLStyle.List

            .Margin = New Padding(0, 0, 0, 0)
            .Padding = New Padding(0, 0, 0, 0)
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.Editor.VarsEditor.ButtonBorder, Skin.Editor.VarsEditor.ButtonBorder}, New Single() {0.0#, 1.0#})

            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin.DarkDisabledColor, Skin.DarkDisabledColor}, New Single() {0.0#, 1.0#})
            .BorderShow = True
            .BorderWidth = sn(1)
            .Corners.All = (.Height / 2) - 0.5
            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Skin.List.Button

            .HLColorClickSolid = Skin.Green

            .TextAlign = ContentAlignment.MiddleLeft
            .Font = Skin.Editor.VarsEditor.HeaderFont
            .ForeColor = Skin.Editor.VarsEditor.ForeColor
            .TextMargin = New Padding(sn(5), 0, sn(1), 0)

            .AuxSpacePercent = 80
            .AuxTextMargin = New Padding(sn(5), 0, sn(10), 0)
            .AuxTextAlign = ContentAlignment.MiddleLeft
            .AuxFont = Skin.Editor.VarsEditor.HeaderAuxFont
            .AuxForeColor = Skin.Editor.VarsEditor.HeaderAuxForeColor
            .Aux2SpacePercent = 20
            .Aux2TextMargin = New Padding(sn(5), 0, sn(10), 0)
            .Aux2TextAlign = ContentAlignment.MiddleRight
            .Aux2Font = Skin.Editor.VarsEditor.Font
            .Aux2ForeColor = Skin.Editor.VarsEditor.ForeColor

            .DisabledTextCol = Skin.DarkGray
        End With

    End Sub
    Public Sub Set_VarsButton_New(ByVal Sender As but_ListButton)

        With Sender
            .Style = but_ListButton.eStyle.Vars
            .HLStyle = but_ListButton.eHLStyle.List

            .Margin = New Padding(0, 0, 0, 0)
            .Padding = New Padding(0, 0, 0, 0)
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.Editor.VarsEditor.ButtonBorder, Skin.Editor.VarsEditor.ButtonBorder}, New Single() {0.0#, 1.0#})

            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin.DarkDisabledColor, Skin.DarkDisabledColor}, New Single() {0.0#, 1.0#})
            .BorderShow = True
            .BorderWidth = sn(1)
            .Corners.All = (.Height / 2) - 0.5
            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Skin.List.Button

            .HLColorClickSolid = Skin.Green

            .TextMargin = New Padding(sn(2), sn(2), sn(5), sn(2))
            .TextAlign = ContentAlignment.MiddleLeft
            .Font = Skin.Editor.VarsEditor.Font
            .ForeColor = Skin.Editor.VarsEditor.ForeColor
            .TextMargin = New Padding(sn(10), sn(2), sn(5), sn(2))

            .AuxSpacePercent = 30
            .AuxTextMargin = New Padding(sn(5), 0, sn(10), 0)
            .AuxTextAlign = ContentAlignment.MiddleRight
            .AuxFont = Skin.Editor.VarsEditor.AuxFont
            .AuxForeColor = Skin.Editor.VarsEditor.AuxForeColor

            .DisabledTextCol = Skin.Editor.VarsEditor.ForeColor

        End With
    End Sub

    ''' <summary>
    ''' Styles a three-text selection button for a menu on side dir. The editmenubuffer padding goes
    ''' on the side opposite dir, which is the side the link line points to when the button is not
    ''' highlighted.
    ''' </summary>
    Public Sub Set_GroupSelButton_New(ByVal sender As but_ListButton, ByVal col As Color, Optional ByVal dir As ButtonDirection = ButtonDirection.Down)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.TriText
            .HLStyle = but_ListButton.eHLStyle.HLList
            .Margin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .Corners.All = sn(8)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.LightBlack, Skin.LightBlack}, New Single() {0.0!, 1.0!})

            ' A dir other than the four handled here leaves Padding and the highlight line
            ' position untouched.
            If dir = ButtonDirection.Left Then
                .Padding = New Padding(sn(0), sn(2), DeckDisplay.editmenubuffer, sn(2))
                .HL_Linepos = but_ListButton.Line_Pos.Left
                .HL_VLineGap = sn(6)
                .HL_HLineGap = sn(12)
            ElseIf dir = ButtonDirection.Right Then
                .Padding = New Padding(DeckDisplay.editmenubuffer, sn(2), sn(0), sn(2))
                .HL_Linepos = but_ListButton.Line_Pos.Right
                .HL_VLineGap = sn(6)
                .HL_HLineGap = sn(12)
            ElseIf dir = ButtonDirection.Up Then
                .Padding = New Padding(sn(2), sn(0), sn(2), DeckDisplay.editmenubuffer)
                .HL_Linepos = but_ListButton.Line_Pos.Top
                .HL_VLineGap = sn(12)
                .HL_HLineGap = sn(6)
            ElseIf dir = ButtonDirection.Down Then
                .Padding = New Padding(sn(2), DeckDisplay.editmenubuffer, sn(2), sn(0))
                ' Up and Down both put the highlight line at the top; they differ only in which
                ' side carries the buffer.
                .HL_Linepos = but_ListButton.Line_Pos.Top
                .HL_VLineGap = sn(12)
                .HL_HLineGap = sn(6)
            End If

            .HL_LineWidth = sn(8)
            .HL_LineColor = col
            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClickSolid = col
            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin.DisabledColor, Skin.DisabledColor}, New Single() {0.0#, 1.0#})
            .DisColorFillSolid = Color.Transparent
            .DisabledTextCol = Skin.LightGray
            ' Read back by HLGroupSelButton_New and HLGroupSelButton2_New.
            .Tag(0) = dir

            .Text = ""


            .TextAlign = ContentAlignment.BottomCenter
            .TextMargin = New Padding(sn(1), sn(1), sn(1), sn(1))

            .ForeColor = Skin.LightBlack
            .Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Regular)

            .AuxText = ""
            .AuxSpacePercent = 22
            .AuxTextAlign = ContentAlignment.TopCenter
            .AuxTextMargin = New Padding(sn(1), sn(0), sn(1), sn(1))

            .AuxForeColor = Skin.LightBlack
            .AuxFont = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)

            .Aux2Text = ""
            .Aux2SpacePercent = 22
            .Aux2TextAlign = ContentAlignment.TopCenter
            .Aux2TextMargin = New Padding(sn(1), sn(0), sn(1), sn(1))

            .Aux2ForeColor = Skin.LightBlack
            .Aux2Font = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        End With
    End Sub
    ''' <summary>
    ''' Same as Set_GroupSelButton_New apart from the aux and second aux spacing (24 and 26 instead
    ''' of 22 and 22) and a larger second aux font.
    ''' </summary>
    Public Sub Set_AccSelButton_New(ByVal sender As but_ListButton, ByVal col As Color, Optional ByVal dir As ButtonDirection = ButtonDirection.Down)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.TriText
            .HLStyle = but_ListButton.eHLStyle.HLList
            .Margin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .Corners.All = sn(8)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.LightBlack, Skin.LightBlack}, New Single() {0.0!, 1.0!})

            If dir = ButtonDirection.Left Then
                .Padding = New Padding(sn(0), sn(2), DeckDisplay.editmenubuffer, sn(2))
                .HL_Linepos = but_ListButton.Line_Pos.Left
                .HL_VLineGap = sn(6)
                .HL_HLineGap = sn(12)
            ElseIf dir = ButtonDirection.Right Then
                .Padding = New Padding(DeckDisplay.editmenubuffer, sn(2), sn(0), sn(2))
                .HL_Linepos = but_ListButton.Line_Pos.Right
                .HL_VLineGap = sn(6)
                .HL_HLineGap = sn(12)
            ElseIf dir = ButtonDirection.Up Then
                .Padding = New Padding(sn(2), sn(0), sn(2), DeckDisplay.editmenubuffer)
                .HL_Linepos = but_ListButton.Line_Pos.Top
                .HL_VLineGap = sn(12)
                .HL_HLineGap = sn(6)
            ElseIf dir = ButtonDirection.Down Then
                .Padding = New Padding(sn(2), DeckDisplay.editmenubuffer, sn(2), sn(0))
                .HL_Linepos = but_ListButton.Line_Pos.Top
                .HL_VLineGap = sn(12)
                .HL_HLineGap = sn(6)
            End If

            .HL_LineWidth = sn(8)
            .HL_LineColor = col
            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClickSolid = col
            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin.DisabledColor, Skin.DisabledColor}, New Single() {0.0#, 1.0#})
            .DisColorFillSolid = Color.Transparent
            .DisabledTextCol = Skin.LightGray
            .Tag(0) = dir

            .Text = ""


            .TextAlign = ContentAlignment.BottomCenter
            .TextMargin = New Padding(sn(1), sn(1), sn(1), sn(1))

            .ForeColor = Skin.LightBlack
            .Font = eFont.Font("Arial Narrow", sn(11), FontStyle.Regular)

            .AuxText = ""
            .AuxSpacePercent = 24
            .AuxTextAlign = ContentAlignment.TopCenter
            .AuxTextMargin = New Padding(sn(1), sn(0), sn(1), sn(1))

            .AuxForeColor = Skin.LightBlack
            .AuxFont = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)

            .Aux2Text = ""
            .Aux2SpacePercent = 26
            .Aux2TextAlign = ContentAlignment.TopCenter
            .Aux2TextMargin = New Padding(sn(1), sn(0), sn(1), sn(1))

            .Aux2ForeColor = Skin.LightBlack
            .Aux2Font = eFont.Font("Arial Narrow", sn(9), FontStyle.Regular)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

        End With
    End Sub
    ''' <summary>
    ''' Switches a group selection button between highlighted and normal. The direction is read from
    ''' Tag(0), so the button must first have been styled by Set_GroupSelButton_New or
    ''' Set_AccSelButton_New.
    ''' </summary>
    Public Sub HLGroupSelButton_New(ByVal sender As but_ListButton, ByVal HLState As Boolean)

        Dim Dir As ButtonDirection = CInt(sender.Tag(0))
        sender.HLState = HLState
        Dim p As Integer = sender.LinkLineWidth


        With sender

            ' When not highlighted, the link line points to the side opposite dir, so Left gives
            ' Right and Up gives Down. When highlighted, its direction is None.
            .LinkLineShow = True
            If Dir = ButtonDirection.Left Then
                If Not HLState Then
                    .LinkLineDirection = ButtonDirection.Right
                Else
                    .LinkLineDirection = ButtonDirection.None
                End If

                ' Only Left and Right buttons drive the accessory link line; Up and Down only
                ' reset the edit menu.
                DisplayAccLinkLine(sender, HLState)

            ElseIf Dir = ButtonDirection.Right Then
                If Not HLState Then
                    .LinkLineDirection = ButtonDirection.Left
                Else
                    .LinkLineDirection = ButtonDirection.None
                End If

                DisplayAccLinkLine(sender, HLState)

            ElseIf Dir = ButtonDirection.Up Then
                If Not HLState Then
                    .LinkLineDirection = ButtonDirection.Down
                Else
                    .LinkLineDirection = ButtonDirection.None
                End If

                resetEditmenu()


            ElseIf Dir = ButtonDirection.Down Then
                If Not HLState Then
                    .LinkLineDirection = ButtonDirection.Up
                Else
                    .LinkLineDirection = ButtonDirection.None
                End If

                resetEditmenu()
            End If


            If Not HLState Then
                .ColorFillSolid = Color.Transparent
                .AuxForeColor = Skin.LightBlack
                .ForeColor = Skin.DarkestGray
                .BorderShow = True
                .HLState = False
            Else
                ' When highlighted, the fill takes the highlight line colour and the border is
                ' dropped, so the button shows as one solid block of that colour.
                .ColorFillSolid = .HL_LineColor
                .AuxForeColor = Skin.Black
                .ForeColor = Skin.Black
                .BorderShow = False
                .HLState = True
            End If
        End With


    End Sub

    ''' <summary>
    ''' This variant toggles the editmenubuffer padding instead of the link line direction. The
    ''' normal state keeps the buffer on the side opposite dir; the highlighted state removes it.
    ''' </summary>
    Public Sub HLGroupSelButton2_New(ByVal sender As but_ListButton, ByVal HLState As Boolean, ByVal pnl As pnl_SimplePanel)
        Dim Dir As ButtonDirection = CInt(sender.Tag(0))

        With sender

            If Dir = ButtonDirection.Left Then
                If Not HLState Then
                    .Padding = New Padding(0, sn(2), DeckDisplay.editmenubuffer, sn(2))
                Else
                    .Padding = New Padding(0, sn(2), 0, sn(2))
                End If

                DisplayAccLinkLine(sender, HLState)

            ElseIf Dir = ButtonDirection.Right Then
                If Not HLState Then
                    .Padding = New Padding(DeckDisplay.editmenubuffer, sn(2), 0, sn(2))
                Else
                    .Padding = New Padding(0, sn(2), 0, sn(2))
                End If

                DisplayAccLinkLine(sender, HLState)
            ElseIf Dir = ButtonDirection.Up Then

                If Not HLState Then
                    .Padding = New Padding(sn(2), 0, sn(2), DeckDisplay.editmenubuffer)
                Else
                    .Padding = New Padding(sn(2), 0, sn(2), 0)
                End If


                resetEditmenu()

            ElseIf Dir = ButtonDirection.Down Then
                If Not HLState Then

                    .Padding = New Padding(sn(2), DeckDisplay.editmenubuffer, sn(2), 0)

                Else
                    .Padding = New Padding(sn(2), 0, sn(2), 0)
                End If
                resetEditmenu()
            End If

            If Not HLState Then
                .ColorFillSolid = Color.Transparent
                .AuxForeColor = Skin.LightBlack
                .ForeColor = Skin.DarkestGray
                .BorderShow = True
                .HLState = False
                ' LowerRight copies LowerLeft after LowerLeft has just been set, so both lower
                ' corners end up with the upper-left radius; the other branch sets both to 0.
                ' Swapping the two lines would copy the old value instead.
                .Corners.LowerLeft = .Corners.UpperLeft
                .Corners.LowerRight = .Corners.LowerLeft

            Else
                .ColorFillSolid = .HL_LineColor
                .AuxForeColor = Skin.LightestWhite
                .ForeColor = Skin.LightWhite
                .BorderShow = False
                .HLState = True
                .Corners.LowerLeft = 0
                .Corners.LowerRight = .Corners.LowerLeft

            End If

        End With
    End Sub


    ''' <summary>
    ''' When highlighted, draws a vertical link line on AccDisplayHolder, in the button's highlight
    ''' colour, from the button's middle down to the holder's bottom. It also moves the edit menu
    ''' holder to AccDisplayHolder's left with a square upper-left corner. When not highlighted, it
    ''' hides the line and restores the edit menu through resetEditmenu.
    ''' </summary>
    Public Sub DisplayAccLinkLine(ByVal sender As but_ListButton, ByVal HLState As Boolean)
        If HLState Then
            With ge.AccDisplayHolder
                .LinkLineColor = sender.HL_LineColor
                .LinkLineWidth = Skin.DefaultLinkLineWidth
                ' This is the button's vertical centre less half the line width, measured from the
                ' scroller's origin; the scroller's Top is taken as a magnitude. Example: Top 300,
                ' scroller Top −120, Height 40 and line width 7 give 300 − 120 + 20 − 3.5 = 196.5.
                ' It is stored as 196, because Integer conversion rounds halves to even.
                Dim X As Integer = sender.Top - Math.Abs(ge.AccScroller.Top) + sender.Height / 2 - .LinkLineWidth / 2
                Dim Y As Integer = ge.AccHolder.Top + X
                ' For a line width of 7, CInt(3.5) rounds to 4 and adding 1 puts the line at x =
                ' 5.
                .LinkLineStartPos = New Point(CInt(.LinkLineWidth / 2) + 1, Y)
                .LinkLineEndPos = New Point(CInt(.LinkLineWidth / 2) + 1, .Height)
                .LinkLineShow = True
            End With

            With ge.EditMenuHolder
                ' The holder is hidden while it is moved and reshaped, then shown again;
                ' resetEditmenu follows the same order.
                .Visible = False
                .Left = ge.AccDisplayHolder.Left
                .Corners.UpperLeft = 0
                .Visible = True
            End With
        Else
            ge.AccDisplayHolder.LinkLineShow = False
            resetEditmenu()
        End If

    End Sub
    ''' <summary>
    ''' Draws the same line as DisplayAccLinkLine but leaves the edit menu holder in place. The
    ''' holder only gets its own link-line colour and width and is made visible.
    ''' </summary>
    Public Sub DisplayAccLinkLine_2(ByVal sender As but_ListButton, ByVal HLState As Boolean)
        If HLState Then
            With ge.AccDisplayHolder
                .LinkLineColor = sender.HL_LineColor
                .LinkLineWidth = Skin.DefaultLinkLineWidth
                Dim X As Integer = sender.Top - Math.Abs(ge.AccScroller.Top) + sender.Height / 2 - .LinkLineWidth / 2
                Dim Y As Integer = ge.AccHolder.Top + X
                .LinkLineStartPos = New Point(CInt(.LinkLineWidth / 2) + 1, Y)
                .LinkLineEndPos = New Point(CInt(.LinkLineWidth / 2) + 1, .Height)
                .LinkLineShow = True
            End With

            With ge.EditMenuHolder
                .LinkLineColor = sender.HL_LineColor
                .LinkLineWidth = Skin.DefaultLinkLineWidth
                .Visible = True

            End With
        Else
            ge.AccDisplayHolder.LinkLineShow = False
            resetEditmenu()
        End If

    End Sub
    ''' <summary>
    ''' Undoes DisplayAccLinkLine's changes to the edit menu holder. Left returns to
    ''' ge.editMenuholderleft, and the upper-left corner again matches the lower-left one.
    ''' </summary>
    Private Sub resetEditmenu()
        With ge.EditMenuHolder
            .Visible = False
            .Left = ge.editMenuholderleft
            .Corners.UpperLeft = .Corners.LowerLeft
            .Visible = True
        End With
    End Sub

    ''' <summary>
    ''' Starts from Set_FunctionButton_New with its default rad of −1, so the button is pill-shaped,
    ''' then sets a larger font and turns locking off.
    ''' </summary>
    Public Sub Set_DialogButton_New(ByVal sender As but_SimpleButton)
        Dim ec As New DaltaraControlClass

        Set_FunctionButton_New(sender)

        With sender
            .CanLock = False
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = eFont.Font("Arial", sn(12.0), FontStyle.Bold)
            .ForeColor = Color.White
        End With

    End Sub


    Public Sub Set_HeadButton_New(ByVal sender As but_IndentedRound)
        Dim ec As New DaltaraControlClass

        With sender
            .Padding = New Padding(0)

            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, New Single() {0.0!, 0.5!, 1.0!})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0, sn(5), 0, 0)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.SingleBitPerPixel
            .Font = eFont.Font("Arial", sn(12), FontStyle.Bold)
            .ForeColor = Color.Black

            .AuxForeColor = Skin.Header.AuxTextColor
            .DisabledAuxTextCol = Skin.LightGray

            .AuxFont = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)

        End With
    End Sub

    ''' <summary>
    ''' Fill, click highlight and border are all transparent or off, so the button draws no shape of
    ''' its own.
    ''' </summary>
    Public Sub Set_HeadOverlayButton_New(ByVal sender As but_SimpleButton)

        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.Transparent
            .BorderWidth = 0
            .BorderShow = False

            ' CShort rounds halves to even, so height 45 gives 22 and height 47 gives 24.
            Dim i As Short = CShort(.Height / 2)
            .Corners.All = i

            .Text = ""
            .AuxText = ""

        End With
    End Sub

    Public Sub Set_Dialog_New(ByVal sender As pnl_SimplePanel)
        Dim ec As New DaltaraControlClass

        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderWidth = Skin.Panels.PanelBorderWidth
            .BorderShow = True
            .BorderFillBlend = Skin.Panels.PanelBorderBlendLight
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .Corners.All = Skin.Panels.PanelCornerRadius
            .ColorFillSolid = Skin.Dialog.DialogMessagePanel

            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(sn(12), sn(12), sn(12), sn(12))

            .Font = eFont.Font("Calibri", sn(14), FontStyle.Bold)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .ForeColor = Color.White
        End With
    End Sub

    Public Sub Set_DialogMessage_New(ByVal sender As pnl_SimplePanel)
        Dim ec As New DaltaraControlClass

        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderWidth = Skin.Panels.PanelBorderWidth
            .BorderShow = True
            .BorderFillBlend = Skin.Panels.PanelBorderBlendLight
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical

            .Corners = New CornersProperty(sn(30))

            .ColorFillSolid = Skin.Dialog.DialogMessagePanel


            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(sn(12), sn(12), sn(12), sn(12))

            .Font = eFont.Font("Calibri", sn(14), FontStyle.Bold)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .ForeColor = Color.White
        End With
    End Sub

    Public Sub Set_DialogNote_New(ByVal sender As pnl_SimplePanel)

        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderWidth = Skin.Panels.PanelBorderWidth
            .BorderShow = True
            .BorderFillBlend = Skin.Panels.PanelBorderBlendLight
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical

            .Corners = New CornersProperty(sn(30))

            .ColorFillSolid = Skin.Panels.PanelColor


            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(sn(12), sn(12), sn(12), sn(12))

            .Font = eFont.Font("Calibri", sn(14), FontStyle.Bold)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .ForeColor = Color.White

        End With

    End Sub

    Public Sub Set_WaitDisplay_New(ByVal sender As pnl_SimplePanel)
        With sender
            .Style = pnl_SimplePanel.eStyle.Task
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderWidth = Skin.Panels.PanelBorderWidth
            .BorderShow = True
            .BorderFillBlend = Skin.Panels.PanelBorderBlendLight
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            ' Under 30 pixels high the panel becomes a pill, e.g. height 24 gives a radius of
            ' 11.5. From 30 up it uses the fixed scaled radius. The 30 is compared with the actual
            ' height, unscaled.
            If sender.Height < 30 Then

                .Corners.All = (sender.Height / 2) - 0.5
            Else
                .Corners = New CornersProperty(sn(30))
            End If

            .ColorFillSolid = Color.DeepSkyBlue

            .ForeColor = Color.DarkBlue
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(12), sn(12), sn(12), sn(12))

            .Font = eFont.Font("Calibri", sn(16), FontStyle.Bold)
            .AuxFont = eFont.Font("Calibri", sn(VariantType.Decimal), FontStyle.Regular)
            .AuxTextAlign = ContentAlignment.MiddleCenter
            .AuxForeColor = Color.DarkBlue
            .AuxTextMargin = New Padding(0, sn(2), 0, 0)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .AuxSpacePercent = 0

        End With

    End Sub
    Public Sub Set_InfoPanel_New(ByVal sender As pnl_SimplePanel)

        With sender
            .Style = pnl_SimplePanel.eStyle.Vars
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderWidth = Skin.Panels.PanelBorderWidth
            .BorderShow = True
            .BorderFillBlend = Skin.Panels.PanelBorderBlendLight
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical

            ' All corners are set small first, then the two left ones are raised to half the
            ' height, giving a round left end. Reversing the order would lose the left radius.
            .Corners.All = sn(5)
            .Corners.UpperLeft = (sender.Height * 0.5) - 0.5
            .Corners.LowerLeft = (sender.Height * 0.5) - 0.5

            .ColorFillSolid = Skin.Information.DialogPanel
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .ForeColor = Skin.LightBlack
            ' The text "i" is drawn in Webdings, so it shows as that font's glyph rather than as a
            ' letter.
            .Font = eFont.Font("Webdings", sn(25), FontStyle.Regular)
            .Text = "i"

            .AuxTextAlign = ContentAlignment.MiddleLeft
            .AuxFont = eFont.Font("Arial", sn(12), FontStyle.Bold)
            .AuxForeColor = Skin.LightBlack
            .AuxSpacePercent = 95
            .TextMargin = New Padding(0, 4, 0, 0)

            .AuxText = ""
        End With

    End Sub
    ''' <summary>
    ''' Same layering as SetBackground_New, but with no Clear and no image option: it always paints
    ''' the radial gradient. Its rounded-rectangle paths are built with True as the last argument
    ''' instead of False.
    ''' </summary>
    Public Sub SetBackground_New_X(ByVal owner As Object, ByVal e As System.Windows.Forms.PaintEventArgs, ByVal hideCenterFrame As Boolean)
        Dim paint As New Drawing2D.ColorBlend
        Dim path As New Drawing2D.GraphicsPath
        Dim rect As New RectangleF

        Dim recta As RectangleF
        Dim WH, HH As Single

        WH = SystemSettings.frmPageWidth
        HH = SystemSettings.frmPageHeight
        Dim Boundary As Single = 0.205
        Dim TotalBoundary As Single = 1 + (2 * Boundary)
        counter += 1
        ' Same ellipse size as SetBackground_New: 20.5% overhang on each side.
        rect = New RectangleF((-1 * WH * Boundary), (-1 * HH * Boundary), (WH * (TotalBoundary)), (HH * (TotalBoundary)))
        path.AddEllipse(rect)

        Using pgb As New Drawing2D.PathGradientBrush(path)
            paint.Colors = New Color() {Skin.Background.BGColor_Rad1, Skin.Background.BGColor_Rad2, Skin.Background.BGColor_Rad3}
            ' Position 0 is the ellipse edge and 1 the centre; see SetBackground_New.
            paint.Positions = New Single() {0.0, 0.12, 1.0}
            pgb.FocusScales = New PointF(0, 0)
            pgb.CenterPoint = New PointF(SystemSettings.frmPageWidth * 0.5, SystemSettings.frmPageHeight * 0.5)
            pgb.InterpolationColors = paint
            e.Graphics.FillPath(pgb, path)
        End Using

        recta = New RectangleF(Skin.Background.FramePos_left, Skin.Background.FramePos_top,
                                   Skin.Background.FrameSize_Width, Skin.Background.FrameSize_Height)


        path = Nothing
        path = New Drawing2D.GraphicsPath
        paint = Nothing
        paint = New Drawing2D.ColorBlend

        If hideCenterFrame Then
            Exit Sub
        End If

        If Not IsNothing(recta) Then
            path = Controls.GetRoundedRectPath(recta, Skin.Background.Frame_Corners, True)
            Using pgb As New Drawing2D.PathGradientBrush(path)
                paint.Colors = New Color() {Skin.Background.BGColor_FrameEdgeBlend, Skin.Background.BGColor_FrameEdge}
                paint.Positions = New Single() {0.0, 1.0}
                Dim EdgeFocalPoints As New cFocalPoints(0.5, 0.5, 0.99, 0.97)
                pgb.FocusScales = EdgeFocalPoints.FocusScales
                pgb.CenterPoint = New PointF(recta.X + recta.Width * (EdgeFocalPoints.CenterPoint.X), recta.Y + recta.Height * EdgeFocalPoints.CenterPoint.Y)
                pgb.InterpolationColors = paint
                e.Graphics.FillPath(pgb, path)
            End Using
        End If


        path = Nothing

        paint = Nothing

        Dim rectb As New RectangleF(Skin.Background.FramePos_left + Skin.Background.Frame_BorderWidth, Skin.Background.FramePos_top + Skin.Background.Frame_BorderWidth,
                                   Skin.Background.FrameSize_Width - (Skin.Background.Frame_BorderWidth * 2), Skin.Background.FrameSize_Height - (Skin.Background.Frame_BorderWidth * 2))
        path = New Drawing2D.GraphicsPath
        paint = New Drawing2D.ColorBlend


        path = Controls.GetRoundedRectPath(rectb, Skin.Background.Frame_Corners, True)

        Using Lgb As New Drawing2D.LinearGradientBrush(rectb, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)

            paint.Colors = New Color() {Skin.Background.BGColor_FrameBlendtop, Skin.Background.BGColor_FrameBlendBottom}

            paint.Positions = New Single() {0.0, 1.0}
            Lgb.InterpolationColors = paint
            e.Graphics.FillPath(Lgb, path)

        End Using

        path = Nothing

        paint = Nothing

    End Sub
    ''' <summary>
    ''' Paints a page background in three layers. First the owner form's BackColor, then a radial
    ''' gradient or the configured image, then the centre frame's edge and its inner gradient unless
    ''' hideCenterFrame is True. owner must be a Form, and SetFrameSize must have run so the frame
    ''' fields are not zero.
    ''' </summary>
    Public Sub SetBackground_New(ByVal owner As Object, ByVal e As System.Windows.Forms.PaintEventArgs, ByVal hideCenterFrame As Boolean)
        Dim paint As New Drawing2D.ColorBlend
        Dim path As New Drawing2D.GraphicsPath
        Dim rect As New RectangleF

        Dim recta As RectangleF
        Dim WH, HH As Single

        WH = SystemSettings.frmPageWidth
        HH = SystemSettings.frmPageHeight
        Dim Boundary As Single = 0.205
        Dim TotalBoundary As Single = 1 + (2 * Boundary)
        counter += 1
        ' CType raises an InvalidCastException here if owner is not a Form.
        e.Graphics.Clear(CType(owner, System.Windows.Forms.Form).BackColor)

        Dim filePath As String = Skin.Background.BackGround_FilePath
        ' In Visual Basic a Nothing string compares equal to "", so the default Nothing path from
        ' Skin.Background takes the gradient branch.
        If filePath = "" Or Not My.Computer.FileSystem.FileExists(filePath) Then
            ' The ellipse overhangs each page edge by Boundary, 20.5% of the page size. For a 1024
            ' × 768 page it is (−209.92, −157.44, 1443.84, 1082.88). At 0.205 the page corners sit
            ' just outside the ellipse, because (0.5 / 0.705)² × 2 ≈ 1.006, which is above 1.
            ' Those corner pixels keep the Clear colour; a Boundary of about 0.21 brings them
            ' inside.
            rect = New RectangleF((-1 * WH * Boundary), (-1 * HH * Boundary), (WH * (TotalBoundary)), (HH * (TotalBoundary)))
            path.AddEllipse(rect)

            Using pgb As New Drawing2D.PathGradientBrush(path)
                paint.Colors = New Color() {Skin.Background.BGColor_Rad1, Skin.Background.BGColor_Rad2, Skin.Background.BGColor_Rad3}
                ' For a PathGradientBrush, position 0 is the path edge and 1 is the centre point.
                ' So Rad1 lies on the ellipse, Rad2 12% of the way in and Rad3 at the centre.
                ' Positions must start at 0, end at 1 and have one entry per colour, or assigning
                ' InterpolationColors throws.
                paint.Positions = New Single() {0.0, 0.12, 1.0}
                ' Zero focus scales shrink the centre colour to a single point.
                pgb.FocusScales = New PointF(0, 0)
                pgb.CenterPoint = New PointF(SystemSettings.frmPageWidth * 0.5, SystemSettings.frmPageHeight * 0.5)
                pgb.InterpolationColors = paint
                e.Graphics.FillPath(pgb, path)
            End Using

        Else
            Dim filename As String = Skin.Background.BackGround_FilePath
            Dim bkimage As New System.IO.FileInfo(filename)
            ' The file is checked a second time here. If it vanished after the first check,
            ' neither the gradient nor the image is drawn and only the Clear colour remains.
            If bkimage.Exists Then

                Dim screenres As Rectangle = Screen.PrimaryScreen.Bounds
                ' Image.FromFile holds the file open until the image is disposed. Using releases
                ' it after each paint, and the file is read again on every paint.
                Using bgImage As Image = Image.FromFile(filename)
                    ' The image is stretched to the primary screen's bounds, not to the form or
                    ' the page. A form smaller than the screen shows only part of it, and a
                    ' different aspect ratio distorts it.
                    e.Graphics.DrawImage(bgImage, 0, 0, screenres.Width, screenres.Height)
                End Using
            End If

        End If

        recta = New RectangleF(Skin.Background.FramePos_left, Skin.Background.FramePos_top,
                                   Skin.Background.FrameSize_Width, Skin.Background.FrameSize_Height)


        path.Dispose()
        path = Nothing

        path = New Drawing2D.GraphicsPath

        paint = Nothing

        paint = New Drawing2D.ColorBlend
        ' With hideCenterFrame set, only the background above is painted.
        If hideCenterFrame Then path.Dispose() : Exit Sub

        If Not IsNothing(recta) Then
            path.Dispose()
            path = Controls.GetRoundedRectPath(recta, Skin.Background.Frame_Corners, False)

            ' The edge brush covers the whole frame first. The inner fill below then covers all
            ' but a band Frame_BorderWidth wide, which is all that stays visible of this layer.
            Using pgb As New Drawing2D.PathGradientBrush(path)


                paint.Colors = New Color() {Skin.Background.BGColor_FrameEdgeBlend, Skin.Background.BGColor_FrameEdge}

                paint.Positions = New Single() {0.0, 1.0}
                Dim EdgeFocalPoints As New cFocalPoints(0.5, 0.5, 0.99, 0.97)
                pgb.FocusScales = EdgeFocalPoints.FocusScales
                pgb.CenterPoint = New PointF(recta.X + recta.Width * (EdgeFocalPoints.CenterPoint.X), recta.Y + recta.Height * EdgeFocalPoints.CenterPoint.Y)
                pgb.InterpolationColors = paint
                e.Graphics.FillPath(pgb, path)

            End Using
        End If


        path.Dispose()
        path = Nothing

        paint = Nothing

        ' The rectangle is inset by Frame_BorderWidth on every side, so width and height each
        ' shrink by twice the border. A 1010 × 696 frame with a border of 4 gives 1002 × 688 at
        ' (left + 4, top + 4).
        Dim rectb As New RectangleF(Skin.Background.FramePos_left + Skin.Background.Frame_BorderWidth, Skin.Background.FramePos_top + Skin.Background.Frame_BorderWidth,
                                   Skin.Background.FrameSize_Width - (Skin.Background.Frame_BorderWidth * 2), Skin.Background.FrameSize_Height - (Skin.Background.Frame_BorderWidth * 2))
        path = New Drawing2D.GraphicsPath
        paint = New Drawing2D.ColorBlend

        path.Dispose()
        path = Controls.GetRoundedRectPath(rectb, Skin.Background.Frame_Corners, False)

        ' The two White arguments are replaced once InterpolationColors is set. An empty rectangle
        ' makes this constructor throw, which is one reason SetFrameSize must run first.
        Using Lgb As New Drawing2D.LinearGradientBrush(rectb, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)

            paint.Colors = New Color() {Skin.Background.BGColor_FrameBlendtop, Skin.Background.BGColor_FrameBlendBottom}

            paint.Positions = New Single() {0.0, 1.0}
            Lgb.InterpolationColors = paint
            e.Graphics.FillPath(Lgb, path)

        End Using

        path.Dispose()
        path = Nothing

        paint = Nothing

    End Sub
    ''' <summary>
    ''' Derives the centre frame from the page size, with equal left and right margins, a tall top
    ''' margin and a small bottom margin. Run it after SystemSettings.frmPageWidth and frmPageHeight
    ''' are final, and before any background or panel paint or any read of Logo_Height.
    ''' </summary>
    Public Sub SetFrameSize()
        Dim framePos_t As Integer = sn(65)
        Dim framePos_l As Integer = sn(7)
        Dim Frame_b As Integer = sn(7)
        Dim Frame_border As Integer = sn(4)

        Skin.Background.FramePos_top = framePos_t
        Skin.Background.FramePos_left = framePos_l

        ' Example, taking the scaled offsets as 65, 7, 7 and 4 on a 1024 × 768 page: height is 768
        ' − 65 − 7 = 696, width is 1024 − 2 × 7 = 1010, right is 1017 and bottom is 761.
        Skin.Background.FrameSize_Height = SystemSettings.frmPageHeight - Skin.Background.FramePos_top - Frame_b
        ' The right margin reuses the left one; Frame_b sets only the bottom margin.
        Skin.Background.FrameSize_Width = SystemSettings.frmPageWidth - (Skin.Background.FramePos_left * 2)
        Skin.Background.Frame_BorderWidth = Frame_border
        Skin.Background.FramePos_right = Skin.Background.FramePos_left + Skin.Background.FrameSize_Width
        Skin.Background.FramePos_bottom = Skin.Background.FramePos_top + Skin.Background.FrameSize_Height
    End Sub
    ''' <summary>
    ''' Paints only the inner frame area, the same rectangle SetBackground_New fills last, in either
    ''' the light or the dark frame colours.
    ''' </summary>
    Public Sub SetPanel_New(ByVal owner As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim paint As New Drawing2D.ColorBlend
        Dim path As New Drawing2D.GraphicsPath
        Dim rect As New RectangleF

        Dim recta As RectangleF

        rect = New RectangleF(Skin.Background.FramePos_left + Skin.Background.Frame_BorderWidth, Skin.Background.FramePos_top + Skin.Background.Frame_BorderWidth,
                                   Skin.Background.FrameSize_Width - (Skin.Background.Frame_BorderWidth * 2), Skin.Background.FrameSize_Height - (Skin.Background.Frame_BorderWidth * 2))
        path = New Drawing2D.GraphicsPath
        paint = New Drawing2D.ColorBlend

        path = Controls.GetRoundedRectPath(rect, Skin.Background.Frame_Corners, False)

        ' Any exception is swallowed and the panel is left unpainted. This includes a non-Form
        ' owner, or an empty frame rectangle before SetFrameSize has run.
        Try
            Using Lgb As New Drawing2D.LinearGradientBrush(rect, Color.White, Color.White, Drawing2D.LinearGradientMode.Vertical)
                ' The form named "BaseDeckForm" always gets the dark blend. ForceDarkBackground
                ' gives it to only the next other paint, because it is cleared straight after use.
                If CType(owner, System.Windows.Forms.Form).Name = "BaseDeckForm" Or Skin.ForceDarkBackground Then
                    paint.Colors = New Color() {Skin.Background.BGColor_DarkFrameBlendtop, Skin.Background.BGColor_DarkFrameBlendBottom}
                    Skin.ForceDarkBackground = False

                Else
                    paint.Colors = New Color() {Skin.Background.BGColor_FrameBlendtop, Skin.Background.BGColor_FrameBlendBottom}
                End If


                paint.Positions = New Single() {0.0, 1.0}
                Lgb.InterpolationColors = paint
                e.Graphics.FillPath(Lgb, path)
            End Using
        Catch ex As Exception
        End Try


        path = Nothing

        paint = Nothing

    End Sub
    Public Sub Set_LoginButton_New(ByVal sender As but_ListButton)
        Dim ec As New DaltaraControlClass
        Dim but As but_ListButton = sender

        ' Starts from Set_SimpleListButton_New; only text layout, fonts and colours are changed
        ' after it.
        Set_SimpleListButton_New(sender, but_ListButton.eStyle.Task)
        but.Text = ""
        but.AuxText = ""
        but.TextAlign = ContentAlignment.MiddleLeft
        but.AuxTextAlign = ContentAlignment.MiddleCenter

        but.TextMargin = New Padding(sn(15), sn(4), sn(0), sn(0))
        but.AuxTextMargin = New Padding(sn(0), 0, sn(10), 0)
        but.AuxSpacePercent = 70

        but.TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        but.Font = eFont.Font("Calibri", sn(11), FontStyle.Italic)
        but.AuxFont = eFont.Font("Calibri", sn(14), FontStyle.Bold)
        but.ForeColor = Skin.LightGray
        but.AuxForeColor = Color.White

    End Sub
    Public Sub Set_HelpButton_new(ByVal sender As but_IndentedRound)
        Dim ec As New DaltaraControlClass

        With sender
            .AsHelpButton = True
            .Padding = New Padding(0)

            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.DarkOrange, Color.Orange}, New Single() {0.0!, 0.5!, 1.0!})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0, sn(5), 0, 0)

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = eFont.Font("Arial", sn(12), FontStyle.Bold)
            .ForeColor = Color.Black

            .StandBy_ForeColor = .ForeColor

            .AuxForeColor = Skin.Header.AuxTextColor
            .DisabledAuxTextCol = Skin.LightGray

            .AuxFont = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)

        End With

    End Sub
    ''' <summary>
    ''' Marks the task as the active one: no border, link line shown, second aux text hidden, and
    ''' right padding widened to three times butPadding.
    ''' </summary>
    Public Sub Set_ActiveTaskBut(ByVal sender As but_TaskButton)

        With sender
            Skin.Editor.VarsEditor.Set_TaskButton_Seleted(sender)
            .BorderShow = False
            .Padding = New Padding(sn(2), 0, Editor.butPadding * 3, 0)
            .LinkLineShow = True
            .Aux2Hide = True
            .AuxSpacePercent = 0
            .TextMargin = New Padding(sn(25), sn(2), sn(2), sn(2))
        End With
    End Sub
    ''' <summary>
    ''' Returns padding, aux spacing, the link line and the border to the values Set_TaskButton_New
    ''' gives; the text margin becomes sn(2) on every side.
    ''' </summary>
    Public Sub Set_DisActiveTaskBut(ByVal sender As but_TaskButton)

        With sender
            Skin.Editor.VarsEditor.Set_TaskButton_UnSelected(sender)
            .HLState = False
            .BorderShow = True
            .Padding = New Padding(sn(2), 0, Editor.butPadding * 2, 0)
            .LinkLineShow = False
            .Aux2Hide = False
            .AuxSpacePercent = 50
            .TextMargin = New Padding(sn(2))
        End With
    End Sub
    Public Sub Set_KB_LockFuncBut_New(ByVal sender As but_KB_Button)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_KB_Button.eShape.Rectangle
            .Style = but_KB_Button.eStyle.Button
            .HLStyle = but_KB_Button.eHLStyle.List
            .Padding = New Padding(0)
            .CanLockButton = True

            ' The shared key styling is applied before the overrides below; moving it later would
            ' undo them.
            Set_KBButton(sender)

            .HLColorClickSolid = Skin.KeyBoard.kBKey_StdLockFuncForeColor
            ' Stores the overridden click colour as the default, so it must follow the line above.
            .defaultHLColorCLickSolid = .HLColorClickSolid
            .Font = Skin.KeyBoard.kBKey_StdLockFuncFont
            .ForeColor = Skin.KeyBoard.kBKey_StdLockFuncForeColor

        End With
    End Sub
    Public Sub Set_KB_StandardBut_New(ByVal sender As but_KB_Button)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_KB_Button.eShape.Rectangle
            .Style = but_KB_Button.eStyle.Button
            .HLStyle = but_KB_Button.eHLStyle.KeyBoard
            .Padding = New Padding(0)

            Set_KBButton(sender)
            .Font = Skin.KeyBoard.kBKey_StdFont
            .ForeColor = Skin.KeyBoard.kBKey_StdForeColor
        End With
    End Sub
    Public Sub Set_KB_StdFuncBut_New(ByVal sender As but_KB_Button)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = but_KB_Button.eShape.Rectangle
            .Style = but_KB_Button.eStyle.Button
            .HLStyle = but_KB_Button.eHLStyle.KeyBoard
            .Padding = New Padding(0)

            Set_KBButton(sender)

            .Font = Skin.KeyBoard.kBKey_StdFuncFont
            .ForeColor = Skin.KeyBoard.kBKey_StdFuncForeColor
        End With
    End Sub

    ''' <summary>
    ''' Common key look used by all the keyboard key setups; it also clears Text and AuxText.
    ''' </summary>
    Public Sub Set_KBButton(ByVal sender As but_KB_Button)

        With sender
            .BorderShow = True
            .BorderWidth = Skin.KeyBoard.KBKey_BorderWidth
            .BorderColor = Skin.KeyBoard.KBKey_Border
            .Corners.All = sn(5)

            .FillType = but_KB_Button.eFillType.Solid
            .ColorFillSolid = Skin.KeyBoard.KBKey_Color

            .HLColorClickSolid = Skin.KeyBoard.KBKey_Highlight
            .DisabledTextCol = Skin.KeyBoard.kBKey_DisabledColor
            .Text = ""
            .AuxText = ""
            .AuxSpacePercent = 0
            .TextAlign = Skin.KeyBoard.KBKey_TextAlign
            .TextMargin = Skin.KeyBoard.KBKey_TextMargin
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
        End With
    End Sub
    ''' <summary>
    ''' Omitted colours (Color.Empty) default to a dark grey border and black text. A colour passed
    ''' in is kept, even Color.Transparent.
    ''' </summary>
    Public Sub Set_DataPanel_V_New(ByVal sender As pnl_SimplePanel, Optional ByVal BorderColor As Color = Nothing, Optional ByVal Forecolor As Color = Nothing, Optional ByVal AuxForecolor As Color = Nothing)
        Dim ec As New DaltaraControlClass
        If BorderColor = Nothing Then BorderColor = Skin.DarkestGray
        If Forecolor = Nothing Then Forecolor = Color.Black
        If AuxForecolor = Nothing Then AuxForecolor = Color.Black

        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .Style = pnl_SimplePanel.eStyle.Task

            .Locked = True
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {BorderColor, BorderColor}, New Single() {0.0, 1.0!})
            .Corners.All = sn(3)
            .HL_HLineGap = sn(7)
            .HL_VLineGap = sn(5)
            .HL_LineWidth = sn(5)
            .HL_Linepos = pnl_SimplePanel.Line_Pos.Left
            .HL_LineColor = Color.Transparent

            .ColorFillSolid = Color.Transparent

            .Text = ""
            .AuxText = ""

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .AuxSpacePercent = 60
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.SystemDefault
            .AuxFont = eFont.Font("Arial Bold", sn(10.0), FontStyle.Regular)
            .Font = eFont.Font("Arial Bold", sn(8.0), FontStyle.Regular)
            .ForeColor = Forecolor
            .AuxForeColor = AuxForecolor

        End With

    End Sub
    Public Sub Set_ControlsButton_New(ByVal sender As but_SimpleButton)
        Dim ec As New DaltaraControlClass

        With sender
            .Shape = CType(1, but_SimpleButton.eShape)
            .Style = but_SimpleButton.eStyle.Button
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0!, 1.0!})
            .Corners.All = sn(5)

            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.RoyalBlue
            .DisabledTextCol = Skin.DisabledColor
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(0))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)
            .ForeColor = Color.White
            .AuxSpacePercent = 0

        End With
    End Sub
#Region "Colors"

    ''' <summary>
    ''' Shared fields initialise in declaration order, so a field that copies another, such as
    ''' DarkDisabledColor from DarkestGray, must come after its source; read earlier, the source is
    ''' still Color.Empty. Colors are structures, so such copies do not follow later changes to the
    ''' source.
    ''' </summary>
    Public Class Skin
        ''' <summary>
        ''' Pixels of exactly this colour become see-through on a form that uses it as
        ''' TransparencyKey, so nothing visible should be drawn in it.
        ''' </summary>
        Public Shared FormTransparencyKey As Color = Color.FromArgb(251, 250, 249)

        Public Shared Orange As Color = Color.FromArgb(255, 163, 0)
        Public Shared DarkOrange As Color = Color.DarkOrange
        Public Shared DarkestOrange As Color = Color.FromArgb(200, 100, 0)
        Public Shared DarkBlue As Color = Color.FromArgb(26, 40, 87)

        Public Shared Red As Color = Color.Red


        Public Shared Green As Color = Color.FromArgb(139, 197, 63)

        Public Shared LightGray As Color = Color.FromArgb(208, 210, 211)
        Public Shared FeintGray As Color = Color.FromArgb(215, 215, 215)
        Public Shared FeintestGray As Color = Color.FromArgb(235, 235, 235)

        Public Shared Gray As Color = Color.FromArgb(146, 148, 151)
        Public Shared MidGray As Color = Color.FromArgb(128, 129, 132)
        Public Shared DarkGray As Color = Color.FromArgb(98, 99, 102)
        Public Shared MenuPanelGray As Color = Color.FromArgb(115, 115, 120)
        Public Shared FuncGray As Color = Color.FromArgb(80, 80, 80)
        Public Shared DarkestGray As Color = Color.FromArgb(60, 60, 60)
        Public Shared PullDownGray As Color = Color.FromArgb(50, 50, 50)

        Public Shared LightBlack As Color = Color.FromArgb(35, 31, 32)
        Public Shared Black As Color = Color.FromArgb(10, 10, 11)

        Public Shared LightestWhite As Color = Color.FromArgb(250, 250, 250)
        Public Shared LightWhite As Color = Color.FromArgb(220, 220, 220)

        Public Shared DisabledColor As Color = Color.FromArgb(208, 210, 211)
        Public Shared DarkDisabledColor As Color = Skin.DarkestGray

        Public Shared ForceDarkBackground As Boolean = False

        Public Shared LightOrange As Color = Color.FromArgb(155, 63, 0)
        Public Shared DefaultLinkLineWidth As Integer = sn(7)


        ''' <summary>
        ''' Returns a two-stop border blend. Without bc2 (Color.Empty), both stops are bc and the
        ''' border is solid.
        ''' </summary>
        Public Shared Function BorderColor(ByVal bc As Color, Optional ByVal bc2 As Color = Nothing) As DaltaraControlClass
            If bc2 = Nothing Then bc2 = bc
            Dim ec As New DaltaraControlClass(New Color() {bc, bc2}, New Single() {0.0!, 1.0!})
            Return ec
        End Function

        Public Class daltaRaLogo
            Public Shared Orange As Color = Color.FromArgb(252, 163, 0)
            Public Shared Blue As Color = Color.FromArgb(26, 40, 87)
            Public Shared Gray As Color = Color.FromArgb(128, 129, 132)
        End Class

        Public Class Background
            Public Shared FramePos_top As Integer = 0
            Public Shared FramePos_left As Integer = 0
            Public Shared FramePos_right As Integer = 0
            Public Shared FramePos_bottom As Integer = 0
            Public Shared FrameSize_Height As Integer = 0
            Public Shared FrameSize_Width As Integer = 0
            Public Shared Frame_BorderWidth As Integer = 0
            ''' <summary>
            ''' The Frame_Corners property returns this same object to every caller.
            ''' </summary>
            Private Shared m_Frame_Corners As New CornersProperty(sn(23))

            Public Shared ReadOnly Property Frame_Corners() As CornersProperty
                Get
                    Return m_Frame_Corners
                End Get
            End Property
            Public Class Logo
                Public Shared ReadOnly Property Logo_Height As Integer
                    Get
                        ' Taken from the strip above the frame less sn(40). Before SetFrameSize
                        ' has run, FramePos_top is 0 and this height is negative.
                        Dim i As Integer = Skin.Background.FramePos_top - sn(40)
                        Return i
                    End Get
                End Property
                Public Shared ReadOnly Property Logo_Width As Integer
                    Get
                        ' Keeps the image's aspect ratio: a 400 × 100 image at height 25 gives
                        ' width 100.
                        Return Logo_Height * (Logo_BackgroundImage.Width / Logo_BackgroundImage.Height)
                    End Get
                End Property
                Public Shared ReadOnly Property Logo_Left As Integer
                    Get
                        Return buttonSpacing
                    End Get
                End Property
                Public Shared ReadOnly Property Logo_Top As Integer
                    Get
                        ' Centres the logo vertically in the strip above the frame, then shifts it
                        ' down by buttonSpacing. With FramePos_top 65 and a logo height of 25,
                        ' 32.5 − 12.5 = 20, plus buttonSpacing.
                        Return buttonSpacing + (Skin.Background.FramePos_top / 2) - (Logo_Height / 2)
                    End Get
                End Property


                ''' <summary>
                ''' Evaluated once, when Logo is first used: the application logo if there is one,
                ''' otherwise the built-in resource. A logo supplied later is not picked up.
                ''' </summary>
                Public Shared Logo_BackgroundImage As Image = If(IsNothing(daltaRa.Common.AppGlobals.GetAppLogo), SetBitmap(My.Resources.daltaRa_Inst, 1, 1), daltaRa.Common.AppGlobals.GetAppLogo)
                Public Shared Logo_BackgroundImageLayout As ImageLayout = ImageLayout.Zoom
                Public Shared Logo_Corners As New CornersProperty(20)
                Public Shared Logo_ColorFillSolid = Color.Gray
                Public Shared Logo_BackColor = Color.Transparent


            End Class

            Public Shared BGColor_Rad1 As Color = Color.FromArgb(200, 200, 200)

            Public Shared BGColor_Rad2 As Color = Color.FromArgb(247, 247, 247)
            Public Shared BGColor_Rad3 As Color = Color.FromArgb(255, 255, 255)

            Public Shared BGColor_FrameEdgeBlend As Color = Color.Transparent
            Public Shared BGColor_FrameEdge As Color = Color.FromArgb(130, 130, 130)
            Public Shared BGColor_FrameBlendtop As Color = Color.FromArgb(255, 255, 255)
            Public Shared BGColor_FrameBlendBottom As Color = Color.FromArgb(220, 220, 220)
            Public Shared BGColor_DarkFrameBlendtop As Color = Color.FromArgb(220, 220, 220)
            Public Shared BGColor_DarkFrameBlendBottom As Color = Color.FromArgb(185, 185, 185)

            ''' <summary>
            ''' A Nothing or missing file makes SetBackground_New paint the radial gradient instead.
            ''' </summary>
            Public Shared BackGround_FilePath As String = Nothing
        End Class


        Public Class General
            Public Shared DisabledText As Color = Skin.DarkestGray
            Public Shared DisabledButton As Color = Color.DimGray
            Public Shared DisabledBorder As Color = Skin.DarkestGray

        End Class


        Public Class Header

            Public Shared TextColor As Color = Color.Black
            Public Shared AuxTextColor As Color = Skin.LightBlack

            Public Shared buttonSize_new As Integer = sn(40)
            Public Shared buttonSpacing_new As Integer = sn(10)

        End Class

        Public Class Dialog
            Public Shared DialogMessagePanel As Color = Color.FromArgb(128, 129, 150)
        End Class

        Public Class Information
            Public Shared DialogPanel As Color = Skin.Orange
        End Class
        Public Class Login

        End Class

        Public Class Tools
            Public Shared HLColor As Color = Color.RoyalBlue


        End Class
        Public Class Help
            Public Shared FrameColor As Color = Color.FromArgb(128, 129, 150)
            ''' <summary>
            ''' Copied from Panels.PanelColor when Help is first used; later changes to
            ''' Panels.PanelColor do not reach it.
            ''' </summary>
            Public Shared PanelColor As Color = Skin.Panels.PanelColor
            Public Shared PanelBorderBlend As New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0, 1.0})
            Public Shared PanelBorderWidth As Integer = sn(1)
            ''' <summary>
            ''' Copied from Frame_Corners.All when Help is first used.
            ''' </summary>
            Public Shared PanelCornerRadius As Integer = Skin.Background.Frame_Corners.All
            Public Shared HelpPageBackColor As Color = Color.WhiteSmoke
        End Class

        Public Class Panels
            Public Shared PanelColor As Color = Skin.DarkGray
            Public Shared LightPanelColor As Color = Color.FromArgb(150, 150, 150)
            Public Shared PanelBorderBlendLight As New DaltaraControlClass(New Color() {Skin.LightWhite, Skin.LightWhite}, New Single() {0.0, 1.0})
            Public Shared PanelBorderBlendDark As New DaltaraControlClass(New Color() {Skin.DarkGray, Skin.DarkGray}, New Single() {0.0, 1.0})
            Public Shared PanelBorderBlendDarkest As New DaltaraControlClass(New Color() {Skin.DarkestGray, Skin.DarkestGray}, New Single() {0.0, 1.0})

            Public Shared PanelBorderWidth As Integer = sn(2)
            Public Shared PanelCornerRadius As Integer = sn(30)
        End Class
        Public Class PageMenu
            Public Shared FillColor As Color = Color.Transparent
            Public Shared Border_Blue As Color = Skin.daltaRaLogo.Blue
            Public Shared Border_Green As Color = Color.DarkGreen
            Public Shared Border_Orange As Color = Skin.daltaRaLogo.Orange
            Public Shared DisabledBorder As Color = Color.Black
            Public Shared HLBackColor As Color = Color.RoyalBlue
            Public Shared DisabledForeColor As Object = Skin.DisabledColor
            Public Shared ForeColor As Color = Skin.LightBlack
            Public Shared SelectedForeColor As Color = Skin.LightestWhite

        End Class

        Public Class FuncButtons

            Public Shared BackColor As Color = Skin.FuncGray
            Public Shared Border As Color = Skin.Orange

            Public Shared HLBackColor As Color = Skin.Green
            Public Shared ForeColor As Color = Skin.LightestWhite
            Public Shared AuxForeColor As Color = Skin.LightWhite
            Public Shared SelectedForeColor As Color = Skin.LightestWhite
            Public Shared SelectedAuxForeColor As Color = Skin.LightestWhite

        End Class

        Public Class List
            Public Shared Button As Color = Skin.DarkestGray
            Public Shared HLColor As Color = Skin.Green
            Public Shared HLColor_Disp As Color = Color.RoyalBlue
            Public Shared Border As Color = Skin.LightestWhite
            Public Shared HLBorder As Color = Skin.DarkestGray
            Public Shared ForeColor As Color = Skin.LightestWhite
            Public Shared AuxForeColor As Color = Skin.LightWhite
            Public Shared SelectedForeColor As Color = Skin.LightestWhite
            Public Shared SelectedAuxForeColor As Color = Skin.LightestWhite

        End Class
        Public Class KeyBoard

            Public Shared KB_BackColor As Color = Color.DarkGray
            Public Shared KB_Corners As New CornersProperty(sn(5))

            ''' <summary>
            ''' A darker shade of DarkGray, worked out by ControlPaint.Dark.
            ''' </summary>
            Public Shared KBKey_Color As Color = ControlPaint.Dark(Color.DarkGray, 0.1)
            Public Shared KBKey_Border As Color = Skin.LightGray
            Public Shared KBKey_BorderWidth As Integer = sn(2)
            Public Shared KBKey_TextMargin As New Padding(0, 0, sn(5), sn(5))
            Public Shared KBKey_TextAlign As ContentAlignment = ContentAlignment.BottomRight

            Public Shared kBKey_StdForeColor As Color = Skin.LightestWhite
            Public Shared kBKey_StdFont = eFont.Font("Arial", sn(15.0!), FontStyle.Regular)
            Public Shared kBKey_StdFontBold = eFont.Font("Arial", sn(17.0!), FontStyle.Bold)
            Public Shared kBKey_StdFuncForeColor As Color = Skin.Orange
            Public Shared kBKey_StdFuncFont = eFont.Font("Arial", sn(15.0!), FontStyle.Regular)
            Public Shared kBKey_StdLockFuncForeColor As Color = Skin.Orange
            Public Shared kBKey_StdLockFuncFont = eFont.Font("Arial", sn(15.0!), FontStyle.Regular)


            Public Shared KBKey_Highlight As Object = Skin.Green
            Public Shared RangeErrorColor As Color = Color.FromArgb(200, 0, 0)
            Public Shared RangeColor As Color = Color.FromArgb(20, 20, 20)
            Public Shared kBKey_DisabledColor As Color = Color.FromArgb(130, 130, 130)

        End Class

        'Interface Editor
        Public Class Editor
            Public Shared Background As Color = Color.Transparent
            Public Shared TaskGroup As Color = Skin.FeintGray
            Public Shared TaskGroupLine As Color = Color.Transparent
            Public Shared TaskButton As Color = Skin.LightestWhite
            Public Shared ForeColor As Color = Skin.DarkestGray
            Public Shared AuxForeColor As Color = Skin.DarkestGray
            Public Shared GroupSelected_Buttons As Color = Skin.DarkestGray
            Public Shared SelectedForeColor As Color = Skin.LightestWhite
            Public Shared SelectedAuxForeColor As Color = Skin.LightWhite
            Public Shared ButtonBorder As Color = Color.FromArgb(20, 20, 20)
            Public Shared TaskButHLColor As Color = Skin.Green
            Public Shared TaskButtonBackgroundColor As Color = Skin.DarkestGray

            ''' <summary>
            ''' Despite its name, this applies the selected text colours over
            ''' TaskButtonBackgroundColor. Set_TaskButton_Unselected below is the one that applies
            ''' the normal editor colours.
            ''' </summary>
            Public Shared Sub SetTaskButtonUnselected(ByVal sender As but_TaskButton)
                sender.HLColorClickSolid = Editor.TaskButtonBackgroundColor
                sender.ForeColor = Editor.SelectedForeColor
                sender.AuxForeColor = Editor.SelectedAuxForeColor
                sender.Aux2ForeColor = Editor.AuxForeColor
            End Sub

            Public Shared Sub Set_TaskButton_Unselected(ByVal sender As but_TaskButton)
                sender.HLColorClickSolid = Editor.TaskButton
                sender.ForeColor = Editor.ForeColor
                sender.AuxForeColor = Editor.AuxForeColor
                sender.Aux2ForeColor = Editor.AuxForeColor
            End Sub

            Public Shared Sub Set_TaskButton_Selected(ByVal sender As but_TaskButton)
                sender.HLColorClickSolid = Editor.TaskButHLColor
                sender.ForeColor = Editor.SelectedForeColor
                sender.AuxForeColor = Editor.SelectedAuxForeColor
                sender.Aux2ForeColor = Editor.SelectedAuxForeColor
            End Sub
            Public Shared Sub Set_GroupSelected_Buttons(ByVal sender As but_TaskButton)
                sender.HLColorClickSolid = Editor.GroupSelected_Buttons
                sender.ForeColor = Skin.LightBlack
                sender.AuxForeColor = Skin.DarkestGray

            End Sub
            ''' <summary>
            ''' But is Object, so its members are bound at run time. It must have ColorFillSolid,
            ''' BorderFillBlend, ForeColor and AuxForeColor; Aux2ForeColor is set only on a
            ''' but_TaskButton. The border colour is ButtonBorder in both states.
            ''' </summary>
            Public Shared Sub HighLightTaskButton(ByVal But As Object, ByVal status As Boolean)
                Dim Color_Backcolor, Color_Border, Color_ForeColor, Color_AuxForeColor As Color
                Select Case status
                    Case True
                        Color_Backcolor = Editor.GroupSelected_Buttons
                        Color_Border = Editor.ButtonBorder
                        Color_ForeColor = Editor.SelectedForeColor
                        Color_AuxForeColor = Editor.SelectedAuxForeColor

                    Case Else
                        Color_Backcolor = Editor.TaskButton
                        Color_Border = Editor.ButtonBorder
                        Color_ForeColor = Editor.ForeColor
                        Color_AuxForeColor = Editor.AuxForeColor

                End Select

                With But

                    .ColorFillSolid = Color_Backcolor
                    .BorderFillBlend = SetBorderBlend(Color_Border)
                    .ForeColor = Color_ForeColor
                    .AuxForeColor = Color_AuxForeColor

                    If TypeOf But Is but_TaskButton Then
                        .Aux2ForeColor = Color_AuxForeColor
                    End If

                End With
            End Sub


            Public Class ListEditor
                Public Shared SelectedTaskGroup As Color = Skin.DarkGray
                Public Shared SelectedWFTask As Color = Skin.DarkestGray

                ''' <summary>
                ''' Copied from SelectedTaskGroup when ListEditor is first used; later changes to
                ''' that field are not reflected.
                ''' </summary>
                Public Shared Panel As Color = SelectedTaskGroup
                Public Shared Button As Color = Skin.DarkestGray
                Public Shared ButtonBorder As Color = Skin.LightestWhite
                Public Shared HLTask As Color = Skin.Green

                ''' <summary>
                ''' Both ListEditor methods keep the same click colour; they differ only in HLState
                ''' and text colour.
                ''' </summary>
                Public Shared Sub Set_TaskButton_Selected(ByVal sender As but_ListButton)
                    sender.HLColorClickSolid = Skin.Editor.ListEditor.HLTask

                    sender.HLState = True

                    sender.ForeColor = Skin.LightBlack
                    sender.AuxForeColor = Skin.DarkestGray
                End Sub

                Public Shared Sub Set_TaskButton_UnSelected(ByVal sender As but_ListButton)
                    sender.HLColorClickSolid = Skin.Editor.ListEditor.HLTask

                    sender.HLState = False
                    sender.ForeColor = Skin.LightestWhite
                    sender.AuxForeColor = Skin.DarkestGray

                End Sub

            End Class

            Public Class VarsEditor

                Public Shared SelectedTaskGroup As Color = Skin.Editor.TaskGroup
                Public Shared SelectedTask As Color = Skin.DarkGray

                Public Shared Panel As Color = SelectedTask
                Public Shared Button As Color = Skin.DarkestGray
                Public Shared ButtonBorder As Color = Skin.LightestWhite
                Public Shared HLColor As Color = Color.RoyalBlue

                Public Shared ForeColor As Color = Skin.LightWhite
                Public Shared AuxForeColor As Color = Skin.LightestWhite

                Public Shared HeaderForeColor As Color = Color.Yellow
                Public Shared HeaderAuxForeColor As Color = Color.Yellow

                Public Shared SelectedForeColor As Color = Skin.DarkestGray
                Public Shared SelectedAuxForeColor As Color = Skin.LightBlack

                Public Shared Font As Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
                Public Shared AuxFont As Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
                Public Shared SubFont As Font = eFont.Font("Arial Narrow", sn(9), FontStyle.Regular)
                Public Shared SubAuxFont As Font = eFont.Font("Arial Narrow", sn(9), FontStyle.Regular)
                Public Shared HeaderFont As Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
                Public Shared HeaderAuxFont As Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
                Public Shared HeaderAux2Font As Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)


                Public Shared Sub Set_TaskButton_Seleted(ByVal sender As but_TaskButton)
                    sender.HLColorClickSolid = Skin.Editor.VarsEditor.SelectedTask
                    sender.ForeColor = Skin.LightestWhite
                    sender.AuxForeColor = Skin.LightWhite


                End Sub

                Public Shared Sub Set_TaskButton_UnSelected(ByVal sender As but_TaskButton)
                    sender.HLColorClickSolid = Skin.Editor.TaskButton
                    sender.ForeColor = Skin.Editor.ForeColor

                    sender.AuxForeColor = Skin.Editor.AuxForeColor

                End Sub
            End Class
        End Class


        'Deck Graphics
        Public Class DeckGraphics
            Public Shared Deck_Monument As Color = Color.FromArgb(50, 50, 51)
            Public Shared Deck_Monument_Offset As Color = Color.FromArgb(40, 40, 41)


            Public Shared Deck_WhiteSatin As Color = Color.FromArgb(241, 241, 234)
            Public Shared Deck_MatArea As Color = Color.FromArgb(100, 100, 102)
            Public Shared Deck_Stripe As Color = Color.FromArgb(0, 181, 226)
            Public Shared Deck_Target As Color = Color.GreenYellow
            Public Shared ToolsHide As Color = Color.FromArgb(40, 40, 41)

            Public Shared UnusedAccDimFactor As Integer = 75

        End Class

        'Button Authority
        Public Class ButAuthority
            Public Shared lineWidth As Integer = sn(2)
            Public Shared lineLengthPercent As Single = 0.1
            Public Shared startCap As Drawing2D.LineCap = Drawing2D.LineCap.Round
            Public Shared endCap As Drawing2D.LineCap = Drawing2D.LineCap.Round
            Public Shared Ypos As Integer = sn(3)

            Public Shared lineColor As Color = Color.OrangeRed

        End Class
    End Class
#End Region


End Module
