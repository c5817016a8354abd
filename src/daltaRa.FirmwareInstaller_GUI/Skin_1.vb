Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>
''' The shared theme: setup methods that give each kind of control its full look, the painters for
''' the page background and the content frame, and the Skin colour and size table they read from.
''' </summary>
Public Module Skin_1

    Private b_color As Color = Color.Gold
    Public bg_color As Color = Color.FromArgb(70, 70, 70)
    Private f_color As Color = Color.White
    ''' <summary>
    ''' Counts background paints for the console trace; it only ever goes up.
    ''' </summary>
    Private counter As Integer = 0
    Private pnlcounter As Integer = 0

    ''' <summary>
    ''' Turns a one-letter code into a page menu border colour. Any other string goes to
    ''' Color.FromName. FromName does not throw for an unknown name; it returns a colour whose ARGB
    ''' is all zero, which draws as transparent.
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
                Catch ex As Exception
                    c = Color.White
                End Try
        End Select
        Return c
    End Function

    ''' <summary>
    ''' Outlined, transparent page menu button whose border and text take the colour from myColor.
    ''' </summary>
    Public Sub Set_PageMenuButton_New(ByVal sender As but_SimpleButton, Optional ByVal myColor As String = "B")
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        Dim c As Color = ConvertToColor(myColor)
        With sender
            .Padding = New Padding(sn(3), 0, sn(3), 0)
            .Margin = New Padding(4)
            .BorderShow = True
            .BorderWidth = sn(1)
            ' The radius is half the control height passed through sn, so the ends are round. It
            ' reads Height at call time; call this after the button has its final size.
            .Corners.All = sn(sender.Height / 2)
            ' The same colour at both stops gives a solid border through the blend-based API.
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {c, c}, New Single() {0.0F, 1.0F})
            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.RoyalBlue
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial Narrow", sn(11), FontStyle.Bold)
            .ForeColor = c
        End With
    End Sub

    ''' <summary>
    ''' Same look as the but_SimpleButton overload, except that BorderShow is left as it is.
    ''' </summary>
    Public Sub Set_PageMenuButton_New(ByVal sender As but_IndentedRound, Optional ByVal myColor As String = "B")
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        Dim c As Color = ConvertToColor(myColor)
        With sender
            .Padding = New Padding(sn(3), 0, sn(3), 0)
            .Margin = New Padding(4)
            .BorderWidth = sn(1)
            .Corners.All = sn(sender.Height / 2)
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {c, c}, New Single() {0.0F, 1.0F})
            .FillType = but_IndentedRound.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.RoyalBlue
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial Narrow", sn(11), FontStyle.Bold)
            .ForeColor = c
        End With
    End Sub

    ''' <summary>
    ''' HLstatus True shows the button as active and enabled. False shows it as disabled. An
    ''' explicit bordercolor is used in both states, but the disabled state always forces
    ''' DisabledForeColor text and hides the highlight line.
    ''' </summary>
    Public Sub SetPageMenuButs(ByVal but As but_SimpleButton, ByVal HLstatus As Boolean, Optional ByVal bordercolor As Color = Nothing)
        Select Case HLstatus
            Case True
                With but
                    ' For a Color, Nothing means Color.Empty. Only that exact value picks the
                    ' default; Color.Transparent or FromArgb(0, 0, 0, 0) do not compare equal to
                    ' it.
                    If bordercolor = Nothing Then bordercolor = Skin.PageMenu.Border_Blue
                    .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {bordercolor, bordercolor}, New Single() {0.0F, 1.0F})
                    .ColorFillSolid = Skin.PageMenu.FillColor
                    .HL_LineColor = bordercolor
                    .ForeColor = bordercolor
                    .Enabled = True
                End With
            Case False
                With but
                    If bordercolor = Nothing Then bordercolor = Skin.PageMenu.DisabledBorder
                    .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {bordercolor, bordercolor}, New Single() {0.0F, 1.0F})
                    .ColorFillSolid = Skin.PageMenu.FillColor
                    .HL_LineColor = Color.Transparent
                    .ForeColor = Skin.PageMenu.DisabledForeColor
                    .Enabled = False
                End With
        End Select
    End Sub

    Public Sub Set_ListButton_New(ByVal sender As but_ListButton, Optional ByVal style As but_ListButton.eStyle = but_ListButton.eStyle.Task)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = style
            .HLStyle = but_ListButton.eHLStyle.List
            ' The vertical padding splits TaskSpacing between top and bottom. CInt rounds halves
            ' to even: a spacing of 10 gives 5 each, and 5 gives 2 each (2.5 rounds to 2).
            .Padding = New Padding(sn(2), CInt(vbSettings.TaskSpacing / 2), sn(15), CInt(vbSettings.TaskSpacing / 2))
            .Margin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {Skin.List.Border, Skin.List.Border}, New Single() {0.0F, 1.0F})
            ' Height / 2 - 0.5 keeps the radius at or below half the height. Height 30 gives 14.5,
            ' which rounds to 14; height 41 gives 20.
            .Corners.All = CInt(sender.Height / 2 - 0.5)
            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Skin.List.Button
            .HLColorClickSolid = Skin.List.HLColor
            .DisabledTextCol = Skin.DarkGray
            .TextShadowShow = False
            .Text = ""
            .Font = New Font("Calibri", sn(13.0F), FontStyle.Bold)
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .AuxText = ""
            .AuxForeColor = Color.LightGray
            .AuxSpacePercent = 50
            .AuxTextMargin = New Padding(sn(2))
            .AuxTextAlign = ContentAlignment.MiddleCenter
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .TextImageRelation = TextImageRelation.Overlay
        End With
    End Sub

    ''' <summary>
    ''' The full list button style is applied first and the zero padding and margin afterwards.
    ''' Swapping the order would bring back the list spacing.
    ''' </summary>
    Public Sub Set_SimpleListButton_New(ByVal sender As but_ListButton, Optional ByVal style As but_ListButton.eStyle = but_ListButton.eStyle.Task)
        Set_ListButton_New(sender, style)
        sender.Padding = New Padding(0)
        sender.Margin = New Padding(0)
    End Sub

    ''' <summary>
    ''' Borderless rounded gray tile with the text at the bottom, over the image.
    ''' </summary>
    Public Sub Set_MainMenuButton_New(ByVal sender As but_SimpleButton)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        sender.Style = but_SimpleButton.eStyle.Button
        sender.Padding = New Padding(0)
        sender.Margin = New Padding(4)
        sender.BorderShow = False
        sender.BorderWidth = 0
        With sender
            .Corners.All = sn(20)
            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = Skin.DarkGray
            .HLColorClickSolid = Color.RoyalBlue
            .TextAlign = ContentAlignment.BottomCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(11.0F), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' The border and text use the same colour, white by default, and the text turns white when
    ''' highlighted.
    ''' </summary>
    Public Sub Set_SimpleButton_New(ByVal sender As but_SimpleButton, Optional ByVal borderColor As Color = Nothing)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        If borderColor = Nothing Then borderColor = Color.White
        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {borderColor, borderColor}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(sender.Height / 2)
            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.RoyalBlue
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial Narrow", sn(11), FontStyle.Bold)
            .ForeColor = borderColor
            .HLForecolor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' -1 makes the corner radius follow the button height (see the overload below). The colours
    ''' come from Skin.FuncButtons.
    ''' </summary>
    Public Sub Set_FunctionButton_New(ByVal sender As but_SimpleButton, Optional ByVal rad As Integer = -1)
        Set_FunctionButton_New(sender, rad, Skin.FuncButtons.Border, Skin.FuncButtons.BackColor, Skin.FuncButtons.ForeColor)
    End Sub

    Public Sub Set_FunctionButton_New(ByVal sender As but_SimpleButton, ByVal rad As Integer, ByVal bColor As Color, ByVal bgColor As Color, ByVal fColor As Color)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {bColor, bColor}, New Single() {0.0F, 1.0F})
            ' -1 asks for a radius derived from the height; Height 30 gives 14. A radius above
            ' half the height is cut to CInt(Height / 2) - 1, so Height 30 with rad 20 also gives
            ' 14. Other values, including 0, are used as passed.
            If rad = -1 Then
                rad = CInt(sender.Height / 2 - 0.5)
            ElseIf rad > sender.Height / 2 Then
                rad = CInt(sender.Height / 2) - 1
            End If
            ' A new CornersProperty replaces the whole object, so any earlier per-corner setting
            ' is discarded.
            .Corners = New CornersProperty(rad, rad, rad, rad)
            ' Disabled buttons get a light-to-dark gray border, whatever bColor is.
            .DisBorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {Color.LightGray, Color.DarkGray}, New Single() {0.0F, 1.0F})
            .ColorFillSolid = bgColor
            .FillType = but_SimpleButton.eFillType.Solid
            .HLColorClickSolid = Color.RoyalBlue
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(2)
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(10.0F), FontStyle.Bold)
            .ForeColor = fColor
        End With
    End Sub

    Public Sub Set_HeaderButton_New(ByVal sender As but_SimpleButton, ByVal HPos As Declarations.StripButPos, ByVal VPos As Declarations.StripButPos, ByVal rad As Integer)
        Set_NewHeaderButton(sender, HPos, VPos, rad, Skin.FuncButtons.Border, Skin.FuncButtons.BackColor, Skin.FuncButtons.ForeColor)
    End Sub

    ''' <summary>
    ''' Rounds only the outer corners of a button inside a header strip. Top-row buttons round among
    ''' the last two corner arguments and bottom-row buttons among the first two. In a row, the Left
    ''' and Right ends round one corner each, Mid rounds none, and a single button rounds both. Any
    ''' other VPos or HPos leaves Corners as it was.
    ''' </summary>
    Public Sub Set_NewHeaderButton(ByVal sender As but_SimpleButton, ByVal HPos As Declarations.StripButPos, ByVal VPos As Declarations.StripButPos, ByVal rad As Integer, ByVal bColor As Color, ByVal bgColor As Color, ByVal fColor As Color)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {bColor, bColor}, New Single() {0.0F, 1.0F})
            If VPos = Declarations.StripButPos.Vertical_Top Then
                If HPos = Declarations.StripButPos.SingleHorizontalBut Then
                    .Corners = New CornersProperty(0, 0, rad, rad)
                ElseIf HPos = Declarations.StripButPos.Horizontal_Left Then
                    .Corners = New CornersProperty(0, 0, rad, 0)
                ElseIf HPos = Declarations.StripButPos.Horizontal_Mid Then
                    .Corners = New CornersProperty(0, 0, 0, 0)
                ElseIf HPos = Declarations.StripButPos.Horizontal_Right Then
                    .Corners = New CornersProperty(0, 0, 0, rad)
                End If
            ElseIf VPos = Declarations.StripButPos.Vertical_Bottom Then
                If HPos = Declarations.StripButPos.SingleHorizontalBut Then
                    .Corners = New CornersProperty(rad, rad, 0, 0)
                ElseIf HPos = Declarations.StripButPos.Horizontal_Left Then
                    .Corners = New CornersProperty(rad, 0, 0, 0)
                ElseIf HPos = Declarations.StripButPos.Horizontal_Mid Then
                    .Corners = New CornersProperty(0, 0, 0, 0)
                ElseIf HPos = Declarations.StripButPos.Horizontal_Right Then
                    .Corners = New CornersProperty(0, rad, 0, 0)
                End If
            End If
            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = bgColor
            .HLColorClickSolid = Skin.Green
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0, sn(5), 0, 0)
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(12.0), FontStyle.Bold)
            .ForeColor = fColor
        End With
    End Sub

    Public Sub Set_StripButton_New(ByVal sender As but_SimpleButton, ByVal HPos As Declarations.StripButPos, ByVal rad As Integer)
        Set_StripButton_New(sender, HPos, rad, Skin.FuncButtons.Border, Skin.FuncButtons.BackColor, Skin.FuncButtons.ForeColor)
    End Sub

    ''' <summary>
    ''' The radius is capped so it never goes past half the height: Height 30 with rad 20 gives
    ''' CInt(14.5) = 14. HPos can also hold a vertical position, so one method serves horizontal and
    ''' vertical strips. A value not listed leaves Corners unchanged.
    ''' </summary>
    Public Sub Set_StripButton_New(ByVal sender As but_SimpleButton, ByVal HPos As Declarations.StripButPos, ByVal rad As Integer, ByVal bColor As Color, ByVal bgColor As Color, ByVal fColor As Color)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {bColor, bColor}, New Single() {0.0F, 1.0F})
            If rad > sender.Height / 2 Then
                rad = CInt(sender.Height / 2 - 0.5)
            End If
            If HPos = Declarations.StripButPos.SingleHorizontalBut Then
                .Corners = New CornersProperty(rad, rad, rad, rad)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Left Then
                ' Left-end buttons round the first and third corner arguments and right-end
                ' buttons the second and fourth, so two joined buttons meet with square edges.
                .Corners = New CornersProperty(rad, 0, rad, 0)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Mid Or HPos = Declarations.StripButPos.Vertical_Mid Then
                .Corners = New CornersProperty(0, 0, 0, 0)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Right Then
                .Corners = New CornersProperty(0, rad, 0, rad)
            ElseIf HPos = Declarations.StripButPos.Vertical_Top Then
                .Corners = New CornersProperty(0, 0, rad, rad)
            ElseIf HPos = Declarations.StripButPos.Vertical_Bottom Then
                .Corners = New CornersProperty(rad, rad, 0, 0)
            End If
            .ColorFillSolid = bgColor
            .FillType = but_SimpleButton.eFillType.Solid
            .HLColorClickSolid = Skin.FuncButtons.HLBackColor
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.BottomCenter
            .TextMargin = New Padding(sn(1), sn(2), sn(1), sn(2))
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(12.0), FontStyle.Regular)
            .ForeColor = fColor
            .AuxSpacePercent = 0
        End With
    End Sub

    ''' <summary>
    ''' Uses the module fields b_color, bg_color and f_color. bg_color is Public, so a change to it
    ''' by other code shows in later calls.
    ''' </summary>
    Public Sub Set_NewVertStripButtton(ByVal sender As but_SimpleButton, ByVal HPos As Declarations.StripButPos, ByVal rad As Integer)
        Set_NewVertStripButton(sender, HPos, rad, b_color, bg_color, f_color)
    End Sub

    ''' <summary>
    ''' Same corner layout as Set_StripButton_New, but rad is used as passed, with no cap at half
    ''' the height.
    ''' </summary>
    Public Sub Set_NewVertStripButton(ByVal sender As but_SimpleButton, ByVal HPos As Declarations.StripButPos, ByVal rad As Integer, ByVal bColor As Color, ByVal bgColor As Color, ByVal fColor As Color)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        If IsNothing(bColor) Then bColor = Color.Gold
        If IsNothing(bgColor) Then bgColor = Color.Transparent
        If IsNothing(fColor) Then fColor = Color.White
        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .HLStyle = but_SimpleButton.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {bColor, bColor}, New Single() {0.0F, 1.0F})
            If HPos = Declarations.StripButPos.SingleHorizontalBut Then
                .Corners = New CornersProperty(rad, rad, rad, rad)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Left Then
                .Corners = New CornersProperty(rad, 0, rad, 0)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Mid Or HPos = Declarations.StripButPos.Vertical_Mid Then
                .Corners = New CornersProperty(0, 0, 0, 0)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Right Then
                .Corners = New CornersProperty(0, rad, 0, rad)
            ElseIf HPos = Declarations.StripButPos.Vertical_Top Then
                .Corners = New CornersProperty(0, 0, rad, rad)
            ElseIf HPos = Declarations.StripButPos.Vertical_Bottom Then
                .Corners = New CornersProperty(rad, rad, 0, 0)
            End If
            .ColorFillSolid = bgColor
            .FillType = but_SimpleButton.eFillType.Solid
            .HLColorClickSolid = Color.RoyalBlue
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.BottomCenter
            .TextMargin = New Padding(sn(2), sn(2), sn(2), sn(4))
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(12.0), FontStyle.Regular)
            .ForeColor = fColor
            .AuxSpacePercent = 0
            .Padding = New Padding(0)
            .Margin = New Padding(0)
        End With
    End Sub

    ''' <summary>
    ''' sender is Object, so every member below is bound at run time. A control without one of these
    ''' properties throws MissingMemberException when this is called.
    ''' </summary>
    Public Sub Set_MenuPanel(ByVal sender As Object)
        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0
            .Corners.All = sn(1)
            .ColorFillSolid = Color.Transparent
        End With
    End Sub

    ''' <summary>
    ''' The left highlight line is sn(8) wide with sn(12) gaps. The sn(25) left text margin below
    ''' keeps the text clear of it.
    ''' </summary>
    Public Sub Set_FileListButton_New(ByVal sender As but_ListButton)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Vars
            .HLStyle = but_ListButton.eHLStyle.List
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {Skin.List.Border, Skin.List.Border}, New Single() {0.0F, 1.0F})
            ' The same half-height rule as list buttons: Height 40 gives 19.5, which rounds to 20.
            .Corners.All = CInt(sender.Height * 0.5 - 0.5)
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
            .TextMargin = New Padding(sn(25), 0, 0, 0)
            .AuxSpacePercent = 30
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(11), FontStyle.Bold)
            .AuxFont = New Font("Arial Narrow", sn(9), FontStyle.Regular)
            .ForeColor = Skin.List.ForeColor
            .AuxForeColor = Skin.List.AuxForeColor
        End With
    End Sub

    Public Sub Set_SimplePanel_New(ByVal sender As pnl_SimplePanel)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0
            .BorderShadeType = LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {Color.Transparent, Color.Transparent}, New Single() {0.0F, 1.0F})
            .Corners.All = 0
            .ColorFillSolid = Color.Transparent
            .BackColor = Color.Transparent
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(10.0F), FontStyle.Regular)
            .ForeColor = Color.Black
        End With
    End Sub

    ''' <summary>
    ''' The fill takes the colour of the parent passed in, so only the rounded corners and text set
    ''' the panel apart.
    ''' </summary>
    Public Sub Set_ListPanel_New(ByVal sender As pnl_SimplePanel, ByVal parentColor As Color)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        sender.Padding = New Padding(0)
        sender.Margin = New Padding(0)
        sender.BorderShow = False
        sender.BorderWidth = 0
        With sender
            .Corners.All = sn(20)
            .ColorFillSolid = parentColor
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(10.0F), FontStyle.Bold)
            .ForeColor = Color.Black
        End With
    End Sub

    ''' <summary>
    ''' Border width, blend, radius and fill come from Skin.Panels, so changing those shared fields
    ''' restyles every panel set afterwards.
    ''' </summary>
    Public Sub Set_Panel_New(ByVal sender As pnl_SimplePanel)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        sender.Padding = New Padding(0)
        sender.Margin = New Padding(0)
        sender.BorderShow = True
        sender.BorderWidth = Skin.Panels.PanelBorderWidth
        sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight
        With sender
            .Corners.All = Skin.Panels.PanelCornerRadius
            .ColorFillSolid = Skin.Panels.PanelColor
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(10.0F), FontStyle.Bold)
            .ForeColor = Color.Black
        End With
    End Sub

    ''' <summary>
    ''' With ButtonDirection.None, Text is left as it is and plain Arial in black is used. A
    ''' direction sets an arrow glyph and the Symbol font together; the Up and Down characters
    ''' depend on that font to draw as arrows.
    ''' </summary>
    Public Sub Set_ArrowButton_New(ByVal sender As but_IndentedRound, Optional ByVal ArrowDir As Declarations.ButtonDirection = Declarations.ButtonDirection.None)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            .Padding = New Padding(0)
            .AutoScroll = True
            .BorderWidth = sn(1)
            .Corners.All = CShort(sn(2))
            .EdgeWidth = sn(2)
            .HLColorClick = New DaltaraControl.daltaRa_ColorBlend(New Color() {Color.Black, Color.Green, Color.LightGreen}, New Single() {0.0F, 0.5F, 1.0F})
            Select Case ArrowDir
                Case Declarations.ButtonDirection.Up
                    .Text = "Ù"
                Case Declarations.ButtonDirection.Down
                    .Text = "Ú"
                Case Declarations.ButtonDirection.Left
                    .Text = "<"
                Case Declarations.ButtonDirection.Right
                    .Text = ">"
            End Select
            .DisabledTextCol = Skin.LightGray
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            If ArrowDir = Declarations.ButtonDirection.None Then
                .Font = New Font("Arial", sn(10.0F), FontStyle.Bold)
                .ForeColor = Color.Black
            Else
                .Font = New Font("Symbol", sn(16), FontStyle.Bold)
                .ForeColor = Skin.LightBlack
            End If
        End With
    End Sub

    ''' <summary>
    ''' The frame is hidden and zero wide. Its corners and blend are still set, and they apply if
    ''' FrameShow is turned on later.
    ''' </summary>
    Public Sub Set_PullDownMenu_new(ByVal sender As pnl_PullDownMenu)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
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
            .FrameBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
            .FrameShadeType = LinearGradientMode.Vertical
            .PointerLineWidth = sn(4)
            .PointerLineColor = Skin.LightestWhite
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(10.0F), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Starts from the function button look with a height-derived radius, then overrides it. These
    ''' lines must stay after that call, or its 10pt font would win over the 12pt one set here.
    ''' </summary>
    Public Sub Set_DialogButton_New(ByVal sender As but_SimpleButton)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        Set_FunctionButton_New(sender, -1)
        sender.CanLock = False
        sender.Text = ""
        sender.AuxText = ""
        sender.TextAlign = ContentAlignment.MiddleCenter
        sender.TextImageRelation = TextImageRelation.Overlay
        sender.TextMargin = New Padding(2)
        sender.TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
        sender.Font = New Font("Arial", sn(12.0F), FontStyle.Bold)
        sender.ForeColor = Color.White
    End Sub

    Public Sub Set_HeadButton_New(ByVal sender As but_IndentedRound)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            .Padding = New Padding(0)
            .HLColorClick = New DaltaraControl.daltaRa_ColorBlend(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0, sn(5), 0, 0)
            ' Unlike the other buttons, text here is drawn without anti-aliasing.
            .TextSmoothingMode = TextRenderingHint.SingleBitPerPixel
            .Font = New Font("Arial", sn(12.0), FontStyle.Bold)
            .ForeColor = Color.Black
            .AuxForeColor = Skin.Header.AuxTextColor
            .DisabledAuxTextCol = Skin.LightGray
            .AuxFont = New Font("Arial Narrow", sn(8.0), FontStyle.Regular)
        End With
    End Sub

    ''' <summary>
    ''' Fill, click highlight and border are all invisible, so nothing of this button is drawn even
    ''' while it is pressed.
    ''' </summary>
    Public Sub Set_HeadOverlayButton_New(ByVal sender As but_SimpleButton)
        sender.Padding = New Padding(0)
        sender.Margin = New Padding(0)
        sender.FillType = but_SimpleButton.eFillType.Solid
        sender.ColorFillSolid = Color.Transparent
        sender.HLColorClickSolid = Color.Transparent
        sender.BorderWidth = 0
        sender.BorderShow = False
        With sender
            ' CShort rounds halves to even: Height 41 gives 20.5, which rounds to 20.
            .Corners.All = CShort(.Height / 2)
            .Text = ""
            .AuxText = ""
        End With
    End Sub

    ''' <summary>
    ''' The corners follow Skin.Panels.PanelCornerRadius. The message and note dialogs below use a
    ''' fixed sn(30) instead.
    ''' </summary>
    Public Sub Set_Dialog_New(ByVal sender As pnl_SimplePanel)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        sender.Padding = New Padding(0)
        sender.Margin = New Padding(0)
        sender.BorderWidth = Skin.Panels.PanelBorderWidth
        sender.BorderShow = True
        sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight
        sender.BorderShadeType = LinearGradientMode.Vertical
        With sender
            .Corners.All = Skin.Panels.PanelCornerRadius
            .ColorFillSolid = Skin.Dialog.DialogMessagePanel
            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(sn(12), sn(12), sn(12), sn(12))
            .Font = New Font("Calibri", sn(14), FontStyle.Bold)
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Same as Set_Dialog_New, except for the fixed sn(30) corners.
    ''' </summary>
    Public Sub Set_DialogMessage_New(ByVal sender As pnl_SimplePanel)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        sender.Padding = New Padding(0)
        sender.Margin = New Padding(0)
        sender.BorderWidth = Skin.Panels.PanelBorderWidth
        sender.BorderShow = True
        sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight
        sender.BorderShadeType = LinearGradientMode.Vertical
        sender.Corners = New CornersProperty(sn(30))
        sender.ColorFillSolid = Skin.Dialog.DialogMessagePanel
        sender.TextAlign = ContentAlignment.TopCenter
        sender.TextMargin = New Padding(sn(12), sn(12), sn(12), sn(12))
        sender.Font = New Font("Calibri", sn(14), FontStyle.Bold)
        sender.TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
        sender.ForeColor = Color.White
    End Sub

    Public Sub Set_DialogNote_New(ByVal sender As pnl_SimplePanel)
        sender.Padding = New Padding(0)
        sender.Margin = New Padding(0)
        sender.BorderWidth = Skin.Panels.PanelBorderWidth
        sender.BorderShow = True
        sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight
        sender.BorderShadeType = LinearGradientMode.Vertical
        sender.Corners = New CornersProperty(sn(30))
        sender.ColorFillSolid = Skin.Panels.PanelColor
        sender.TextAlign = ContentAlignment.TopCenter
        sender.TextMargin = New Padding(sn(12), sn(12), sn(12), sn(12))
        sender.Font = New Font("Calibri", sn(14), FontStyle.Bold)
        sender.TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
        sender.ForeColor = Color.White
    End Sub

    ''' <summary>
    ''' A rounded, sky-blue busy panel with dark blue main and aux text.
    ''' </summary>
    Public Sub Set_WaitDisplay_New(ByVal sender As pnl_SimplePanel)
        sender.Style = pnl_SimplePanel.eStyle.Task
        sender.Padding = New Padding(0)
        sender.Margin = New Padding(0)
        sender.BorderWidth = Skin.Panels.PanelBorderWidth
        sender.BorderShow = True
        sender.BorderFillBlend = Skin.Panels.PanelBorderBlendLight
        sender.BorderShadeType = LinearGradientMode.Vertical
        sender.Corners = New CornersProperty(sn(30))
        sender.ColorFillSolid = Color.DeepSkyBlue
        sender.ForeColor = Color.DarkBlue
        sender.TextAlign = ContentAlignment.MiddleCenter
        sender.TextMargin = New Padding(sn(12), sn(12), sn(12), sn(12))
        sender.Font = New Font("Calibri", sn(16), FontStyle.Bold)
        sender.AuxFont = New Font("Calibri", sn(14), FontStyle.Regular)
        sender.AuxTextAlign = ContentAlignment.MiddleCenter
        sender.AuxForeColor = Color.DarkBlue
        sender.AuxTextMargin = New Padding(0, sn(2), 0, 0)
        sender.TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
        sender.AuxSpacePercent = 0
    End Sub

    ''' <summary>
    ''' A tab shape: all corners start at sn(5), then the two left corners are raised to half the
    ''' height. The order matters, since setting All afterwards would undo the left corners.
    ''' </summary>
    Public Sub Set_InfoPanel_New(ByVal sender As pnl_SimplePanel)
        With sender
            .Style = pnl_SimplePanel.eStyle.Vars
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderWidth = Skin.Panels.PanelBorderWidth
            .BorderShow = True
            .BorderFillBlend = Skin.Panels.PanelBorderBlendLight
            .BorderShadeType = LinearGradientMode.Vertical
            .Corners.All = sn(5)
            .Corners.UpperLeft = CInt(.Height * 0.5 - 0.5)
            .Corners.LowerLeft = CInt(.Height * 0.5 - 0.5)
            .ColorFillSolid = Skin.Information.DialogPanel
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .ForeColor = Skin.LightBlack
            .Font = New Font("Webdings", sn(25), FontStyle.Regular)
            .Text = "i"
            .AuxTextAlign = ContentAlignment.MiddleLeft
            .AuxFont = New Font("Arial", sn(12), FontStyle.Bold)
            .AuxForeColor = Skin.LightBlack
            ' Most of the width goes to AuxText, with the Text glyph in the narrow part that
            ' remains.
            .AuxSpacePercent = 95
            .TextMargin = New Padding(0, 4, 0, 0)
            .AuxText = ""
        End With
    End Sub

    ''' <summary>
    ''' Paints the radial page background, then the framed content area unless hideCenterFrame is
    ''' True. Unlike SetBackground_New, it does not clear first, never draws a background image, and
    ''' passes True to GetRoundedRectPath.
    ''' </summary>
    Public Sub SetBackground_New_X(ByVal owner As Object, ByVal e As PaintEventArgs, ByVal hideCenterFrame As Boolean)
        Dim frameRect As RectangleF
        Dim innerRect As RectangleF
        Dim blend As New ColorBlend()
        Dim path As New GraphicsPath()
        Dim ellipseRect As RectangleF = Nothing
        Dim pageWidth As Single = vbSettings.frmPageWidth
        Dim pageHeight As Single = vbSettings.frmPageHeight
        ' The ellipse reaches 20.5% of the page size past every edge, so the gradient has room to
        ' fade before the page corners. For a 1000-wide page it spans x = -205 to 1205, width 1410
        ' (scale 1.41).
        Dim overhang As Single = 0.205F
        Dim scale As Single = 1 + 2 * overhang

        ' Shared with SetBackground_New, so the logged number counts paints from both methods
        ' together.
        counter += 1
        Console.WriteLine(String.Format("Painting Background ({0})", counter))

        ellipseRect = New RectangleF(-1 * pageWidth * overhang, -1 * pageHeight * overhang, pageWidth * scale, pageHeight * scale)
        path.AddEllipse(ellipseRect)
        Using radialBrush As New PathGradientBrush(path)
            blend.Colors = New Color() {Skin.Background.BGColor_Rad1, Skin.Background.BGColor_Rad2, Skin.Background.BGColor_Rad3}
            ' For a PathGradientBrush, blend position 0 is the path boundary and 1 is the centre
            ' point. So BGColor_Rad1 sits on the ellipse edge, Rad2 is 12% of the way inward, and
            ' Rad3 fills the middle.
            blend.Positions = New Single() {0.0F, 0.12F, 1.0F}
            ' A (0, 0) focus scale shrinks the centre colour to a single point, so the blend runs
            ' all the way from the centre to the ellipse edge.
            radialBrush.FocusScales = New PointF(0, 0)
            ' This is also the ellipse centre, because the ellipse is symmetric about the page:
            ' -0.205w + 1.41w / 2 = 0.5w.
            radialBrush.CenterPoint = New PointF(vbSettings.frmPageWidth * 0.5F, vbSettings.frmPageHeight * 0.5F)
            radialBrush.InterpolationColors = blend
            e.Graphics.FillPath(radialBrush, path)
        End Using

        ' All frame values come from SetFrameSize. Until it has run they are all 0, and this
        ' rectangle is empty.
        frameRect = New RectangleF(Skin.Background.FramePos_left, Skin.Background.FramePos_top, Skin.Background.FrameSize_Width, Skin.Background.FrameSize_Height)
        path = Nothing
        path = New GraphicsPath()
        blend = Nothing
        blend = New ColorBlend()

        If Not hideCenterFrame Then
            If Not IsNothing(frameRect) Then
                path = Controls.GetRoundedRectPath(frameRect, Skin.Background.Frame_Corners, True)
                Using edgeBrush As New PathGradientBrush(path)
                    ' The boundary gets BGColor_FrameEdgeBlend and the centre gets
                    ' BGColor_FrameEdge. The inner fill below paints over the middle, so only a
                    ' band Frame_BorderWidth wide stays visible as the frame edge.
                    blend.Colors = New Color() {Skin.Background.BGColor_FrameEdgeBlend, Skin.Background.BGColor_FrameEdge}
                    blend.Positions = New Single() {0.0F, 1.0F}
                    Dim focalPoints As New cFocalPoints(0.5F, 0.5F, 0.99F, 0.97F)
                    edgeBrush.FocusScales = focalPoints.FocusScales()
                    edgeBrush.CenterPoint = New PointF(frameRect.X + frameRect.Width * focalPoints.CenterPoint().X, frameRect.Y + frameRect.Height * focalPoints.CenterPoint().Y)
                    edgeBrush.InterpolationColors = blend
                    e.Graphics.FillPath(edgeBrush, path)
                End Using
            End If
            path = Nothing
            blend = Nothing

            ' Inset by Frame_BorderWidth on every side. For example, a frame at 7,65 sized 1010 x
            ' 528 with border 4 gives 11,69 sized 1002 x 520.
            innerRect = New RectangleF(Skin.Background.FramePos_left + Skin.Background.Frame_BorderWidth, Skin.Background.FramePos_top + Skin.Background.Frame_BorderWidth, Skin.Background.FrameSize_Width - Skin.Background.Frame_BorderWidth * 2, Skin.Background.FrameSize_Height - Skin.Background.Frame_BorderWidth * 2)
            path = New GraphicsPath()
            blend = New ColorBlend()
            path = Controls.GetRoundedRectPath(innerRect, Skin.Background.Frame_Corners, True)
            ' The two colour arguments do not show; the two-colour InterpolationColors assigned
            ' below decide the top and bottom colours.
            Using frameBrush As New LinearGradientBrush(innerRect, Color.White, Color.White, LinearGradientMode.Vertical)
                blend.Colors = New Color() {Skin.Background.BGColor_FrameBlendtop, Skin.Background.BGColor_FrameBlendBottom}
                blend.Positions = New Single() {0.0F, 1.0F}
                frameBrush.InterpolationColors = blend
                e.Graphics.FillPath(frameBrush, path)
            End Using
            path = Nothing
            blend = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Paints the whole page: clear, then either the image file or the radial gradient, then the
    ''' frame unless hideCenterFrame is True. owner must be a Form, or the CType below throws
    ''' InvalidCastException.
    ''' </summary>
    Public Sub SetBackground_New(ByVal owner As Object, ByVal e As PaintEventArgs, ByVal hideCenterFrame As Boolean)
        Dim frameRect As RectangleF
        Dim innerRect As RectangleF
        Dim blend As New ColorBlend()
        Dim path As New GraphicsPath()
        Dim ellipseRect As RectangleF = Nothing
        Dim pageWidth As Single = vbSettings.frmPageWidth
        Dim pageHeight As Single = vbSettings.frmPageHeight
        Dim overhang As Single = 0.205F
        Dim scale As Single = 1 + 2 * overhang

        counter += 1
        Console.WriteLine(String.Format("Painting Background ({0})", counter))

        ' Clearing first means that areas the image or ellipse leave uncovered show the form's
        ' BackColor, not what the last paint left there.
        e.Graphics.Clear(CType(owner, Form).BackColor)

        Dim filePath As String = Skin.Background.BackGround_FilePath
        ' In VB a Nothing string compares equal to "", so the default BackGround_FilePath of
        ' Nothing takes the gradient branch. Or evaluates both sides.
        If filePath = "" Or Not My.Computer.FileSystem.FileExists(filePath) Then
            ellipseRect = New RectangleF(-1 * pageWidth * overhang, -1 * pageHeight * overhang, pageWidth * scale, pageHeight * scale)
            path.AddEllipse(ellipseRect)
            Using radialBrush As New PathGradientBrush(path)
                blend.Colors = New Color() {Skin.Background.BGColor_Rad1, Skin.Background.BGColor_Rad2, Skin.Background.BGColor_Rad3}
                blend.Positions = New Single() {0.0F, 0.12F, 1.0F}
                radialBrush.FocusScales = New PointF(0, 0)
                radialBrush.CenterPoint = New PointF(vbSettings.frmPageWidth * 0.5F, vbSettings.frmPageHeight * 0.5F)
                radialBrush.InterpolationColors = blend
                e.Graphics.FillPath(radialBrush, path)
            End Using
        Else
            Dim imagePath As String = Skin.Background.BackGround_FilePath
            ' Checked again before loading. If the file is gone by now, only the clear colour from
            ' above shows behind the frame.
            If (New IO.FileInfo(imagePath)).Exists Then
                ' The image is stretched to the primary screen size, not the form or page size, so
                ' its aspect ratio follows the screen.
                Dim screenBounds As Rectangle = Screen.PrimaryScreen.Bounds
                ' Image.FromFile keeps the file open until the image is disposed. Using releases
                ' it after this one draw, and the file is read again on every paint.
                Using backgroundImage As Image = Image.FromFile(imagePath)
                    e.Graphics.DrawImage(backgroundImage, 0, 0, screenBounds.Width, screenBounds.Height)
                End Using
            End If
        End If

        frameRect = New RectangleF(Skin.Background.FramePos_left, Skin.Background.FramePos_top, Skin.Background.FrameSize_Width, Skin.Background.FrameSize_Height)
        path = Nothing
        path = New GraphicsPath()
        blend = Nothing
        blend = New ColorBlend()

        If Not hideCenterFrame Then
            If Not IsNothing(frameRect) Then
                ' False here, where SetBackground_New_X passes True. The two methods therefore
                ' build their frame paths differently.
                path = Controls.GetRoundedRectPath(frameRect, Skin.Background.Frame_Corners, False)
                Using edgeBrush As New PathGradientBrush(path)
                    blend.Colors = New Color() {Skin.Background.BGColor_FrameEdgeBlend, Skin.Background.BGColor_FrameEdge}
                    blend.Positions = New Single() {0.0F, 1.0F}
                    Dim focalPoints As New cFocalPoints(0.5F, 0.5F, 0.99F, 0.97F)
                    edgeBrush.FocusScales = focalPoints.FocusScales()
                    edgeBrush.CenterPoint = New PointF(frameRect.X + frameRect.Width * focalPoints.CenterPoint().X, frameRect.Y + frameRect.Height * focalPoints.CenterPoint().Y)
                    edgeBrush.InterpolationColors = blend
                    e.Graphics.FillPath(edgeBrush, path)
                End Using
            End If
            path = Nothing
            blend = Nothing

            innerRect = New RectangleF(Skin.Background.FramePos_left + Skin.Background.Frame_BorderWidth, Skin.Background.FramePos_top + Skin.Background.Frame_BorderWidth, Skin.Background.FrameSize_Width - Skin.Background.Frame_BorderWidth * 2, Skin.Background.FrameSize_Height - Skin.Background.Frame_BorderWidth * 2)
            path = New GraphicsPath()
            blend = New ColorBlend()
            path = Controls.GetRoundedRectPath(innerRect, Skin.Background.Frame_Corners, False)
            Using frameBrush As New LinearGradientBrush(innerRect, Color.White, Color.White, LinearGradientMode.Vertical)
                blend.Colors = New Color() {Skin.Background.BGColor_FrameBlendtop, Skin.Background.BGColor_FrameBlendBottom}
                blend.Positions = New Single() {0.0F, 1.0F}
                frameBrush.InterpolationColors = blend
                e.Graphics.FillPath(frameBrush, path)
            End Using
            path = Nothing
            blend = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Lays out the content frame from the page size. It must run before any background or panel
    ''' paint and before the Logo sizes are read, because they all use these fields. Example with
    ''' frameTop, frameLeft and frameBottomGap at 65, 7 and 7 on a 1024 x 600 page: height 600 - 65
    ''' - 7 = 528, width 1024 - 14 = 1010, right 1017, bottom 593.
    ''' </summary>
    Public Sub SetFrameSize()
        Dim frameTop As Integer = sn(65)
        Dim frameLeft As Integer = sn(7)
        Dim frameBottomGap As Integer = sn(7)
        Dim frameBorder As Integer = sn(4)
        Skin.Background.FramePos_top = frameTop
        Skin.Background.FramePos_left = frameLeft
        Skin.Background.FrameSize_Height = vbSettings.frmPageHeight - Skin.Background.FramePos_top - frameBottomGap
        ' The left offset is used on both sides, so the frame is centred horizontally. The bottom
        ' gap is set on its own.
        Skin.Background.FrameSize_Width = vbSettings.frmPageWidth - Skin.Background.FramePos_left * 2
        Skin.Background.Frame_BorderWidth = frameBorder
        Skin.Background.FramePos_right = Skin.Background.FramePos_left + Skin.Background.FrameSize_Width
        Skin.Background.FramePos_bottom = Skin.Background.FramePos_top + Skin.Background.FrameSize_Height
    End Sub

    ''' <summary>
    ''' Paints only the inner content panel of the frame, with no radial background and no edge
    ''' band.
    ''' </summary>
    Public Sub SetPanel_New(ByVal owner As Object, ByVal e As PaintEventArgs)
        Dim panelRect As RectangleF
        Dim blend As New ColorBlend()
        Dim path As New GraphicsPath()
        panelRect = New RectangleF(Skin.Background.FramePos_left + Skin.Background.Frame_BorderWidth, Skin.Background.FramePos_top + Skin.Background.Frame_BorderWidth, Skin.Background.FrameSize_Width - Skin.Background.Frame_BorderWidth * 2, Skin.Background.FrameSize_Height - Skin.Background.Frame_BorderWidth * 2)
        path = New GraphicsPath()
        blend = New ColorBlend()
        path = Controls.GetRoundedRectPath(panelRect, Skin.Background.Frame_Corners, False)
        ' Any failure inside, such as a non-Form owner or a zero-size rectangle rejected by
        ' LinearGradientBrush before SetFrameSize has run, only beeps, and the panel is not
        ' painted.
        Try
            Using panelBrush As New LinearGradientBrush(panelRect, Color.White, Color.White, LinearGradientMode.Vertical)
                ' Uses the dark gradient for the form named "BaseDeckForm", or once when
                ' ForceDarkBackground is set. The flag is cleared here, so a caller must set it
                ' again before each paint that should be dark.
                If CType(owner, Form).Name = "BaseDeckForm" Or Skin.ForceDarkBackground Then
                    blend.Colors = New Color() {Skin.Background.BGColor_DarkFrameBlendtop, Skin.Background.BGColor_DarkFrameBlendBottom}
                    Skin.ForceDarkBackground = False
                Else
                    blend.Colors = New Color() {Skin.Background.BGColor_FrameBlendtop, Skin.Background.BGColor_FrameBlendBottom}
                End If
                blend.Positions = New Single() {0.0F, 1.0F}
                panelBrush.InterpolationColors = blend
                e.Graphics.FillPath(panelBrush, path)
            End Using
        Catch ex As Exception
            Beep()
        End Try
        path = Nothing
        blend = Nothing
    End Sub

    ''' <summary>
    ''' The base style is applied inside the With block before the overrides, so the text, font and
    ''' colour set here replace what Set_SimpleListButton_New set.
    ''' </summary>
    Public Sub Set_LoginButton_New(ByVal sender As but_ListButton)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            Set_SimpleListButton_New(sender, but_ListButton.eStyle.Task)
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleLeft
            .AuxTextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(15), sn(4), 0, 0)
            .AuxTextMargin = New Padding(sn(0), 0, sn(10), 0)
            .AuxSpacePercent = 70
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Calibri", sn(11), FontStyle.Italic)
            .AuxFont = New Font("Calibri", sn(14), FontStyle.Bold)
            .ForeColor = Skin.LightGray
            .AuxForeColor = Color.White
        End With
    End Sub

    Public Sub Set_SelectButton_new(ByVal sender As but_IndentedRound)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            .Padding = New Padding(0)
            .Style = but_IndentedRound.eStyle.Normal
            .HLColorClick = New DaltaraControl.daltaRa_ColorBlend(New Color() {Skin.Green, Skin.Green}, New Single() {0.0F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0, sn(5), 0, 0)
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(12.0), FontStyle.Bold)
            .ForeColor = Color.Black
            .AuxForeColor = Skin.Header.AuxTextColor
            .DisabledAuxTextCol = Skin.LightGray
            .AuxFont = New Font("Arial Narrow", sn(8.0), FontStyle.Regular)
        End With
    End Sub

    Public Sub Set_HelpButton_new(ByVal sender As but_IndentedRound)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        With sender
            .AsHelpButton = True
            .Padding = New Padding(0)
            .HLColorClick = New DaltaraControl.daltaRa_ColorBlend(New Color() {Color.Black, Color.DarkOrange, Color.Orange}, New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0, sn(5), 0, 0)
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
            .Font = New Font("Arial", sn(12.0), FontStyle.Bold)
            .ForeColor = Color.Black
            .AuxForeColor = Skin.Header.AuxTextColor
            .DisabledAuxTextCol = Skin.LightGray
            .AuxFont = New Font("Arial Narrow", sn(8.0), FontStyle.Regular)
        End With
    End Sub

    ''' <summary>
    ''' defaultHLColorCLickSolid is copied from HLColorClickSolid only after Set_KBButton has set
    ''' the keyboard highlight, so it stores that colour and not the control's earlier one.
    ''' </summary>
    Public Sub Set_KB_LockFuncBut_New(ByVal sender As but_KB_Button)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        sender.Shape = but_KB_Button.eShape.Rectangle
        sender.Style = but_KB_Button.eStyle.Button
        sender.HLStyle = but_KB_Button.eHLStyle.KeyBoard
        sender.Padding = New Padding(0)
        sender.CanLockButton = True
        With sender
            Set_KBButton(sender)
            .defaultHLColorCLickSolid = .HLColorClickSolid
            .Font = Skin.KeyBoard.kBKey_StdLockFuncFont
            .ForeColor = Skin.KeyBoard.kBKey_StdLockFuncForeColor
        End With
    End Sub

    ''' <summary>
    ''' A letter key: the shared key base plus the standard font and colour.
    ''' </summary>
    Public Sub Set_KB_StandardBut_New(ByVal sender As but_KB_Button)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        sender.Shape = but_KB_Button.eShape.Rectangle
        sender.Style = but_KB_Button.eStyle.Button
        sender.HLStyle = but_KB_Button.eHLStyle.KeyBoard
        sender.Padding = New Padding(0)
        With sender
            Set_KBButton(sender)
            .Font = Skin.KeyBoard.kBKey_StdFont
            .ForeColor = Skin.KeyBoard.kBKey_StdForeColor
        End With
    End Sub

    ''' <summary>
    ''' A function key: the shared key base plus the function key font and orange text.
    ''' </summary>
    Public Sub Set_KB_StdFuncBut_New(ByVal sender As but_KB_Button)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
        sender.Shape = but_KB_Button.eShape.Rectangle
        sender.Style = but_KB_Button.eStyle.Button
        sender.HLStyle = but_KB_Button.eHLStyle.KeyBoard
        sender.Padding = New Padding(0)
        With sender
            Set_KBButton(sender)
            .Font = Skin.KeyBoard.kBKey_StdFuncFont
            .ForeColor = Skin.KeyBoard.kBKey_StdFuncForeColor
        End With
    End Sub

    ''' <summary>
    ''' The common base for all keyboard keys. The callers set Font and ForeColor after calling it,
    ''' so those two are not set here.
    ''' </summary>
    Public Sub Set_KBButton(ByVal sender As but_KB_Button)
        sender.BorderShow = True
        sender.BorderWidth = Skin.KeyBoard.KBKey_BorderWidth
        sender.BorderColor = Skin.KeyBoard.KBKey_Border
        With sender
            .Corners.All = CShort(sn(5))
            .FillType = but_KB_Button.eFillType.Solid
            .ColorFillSolid = Skin.KeyBoard.KBKey_Color
            .HLColorClickSolid = Skin.KeyBoard.KBKey_Highlight
            .DisabledTextCol = Skin.KeyBoard.kBKey_DisabledColor
            .Text = ""
            .AuxText = ""
            .AuxSpacePercent = 0
            .TextAlign = Skin.KeyBoard.KBKey_TextAlign
            .TextMargin = Skin.KeyBoard.KBKey_TextMargin
            .TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
        End With
    End Sub

    ''' <summary>
    ''' Any colour argument left as Nothing (Color.Empty) falls back to DarkestGray for the border
    ''' and Black for both texts.
    ''' </summary>
    Public Sub Set_DataPanel_V_New(ByVal sender As pnl_SimplePanel, Optional ByVal BorderColor As Color = Nothing, Optional ByVal Forecolor As Color = Nothing, Optional ByVal AuxForecolor As Color = Nothing)
        Dim colorBlend As New DaltaraControl.daltaRa_ColorBlend()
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
            .BorderShadeType = LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {BorderColor, BorderColor}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(3)
            .HL_HLineGap = sn(7)
            .HL_VLineGap = sn(5)
            .HL_LineWidth = sn(5)
            .HL_Linepos = pnl_SimplePanel.Line_Pos.Left
            ' The highlight line's geometry is set, but its colour is transparent, so nothing is
            ' drawn until another colour is assigned.
            .HL_LineColor = Color.Transparent
            .ColorFillSolid = Color.Transparent
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .AuxSpacePercent = 60
            .TextSmoothingMode = TextRenderingHint.SystemDefault
            .AuxFont = New Font("Arial Bold", sn(10.0F), FontStyle.Regular)
            .Font = New Font("Arial Bold", sn(8.0F), FontStyle.Regular)
            .ForeColor = Forecolor
            .AuxForeColor = AuxForecolor
        End With
    End Sub

    Public Sub Set_Info(ByVal sender As pnl_SimpleText)
        sender.Padding = New Padding(0)
        sender.CornerSize = sn(8)
        sender.ColorFillSolid = Color.Black
        sender.Textpos = pnl_SimpleText.eTextPos.middle
        sender.TextStyle = pnl_SimpleText.eTextStyle.leftRight
        sender.Text = ""
        sender.AuxText = ""
        sender.TextAlign = ContentAlignment.MiddleLeft
        sender.TextMargin = New Padding(sn(2))
        sender.TextSmoothingMode = TextRenderingHint.ClearTypeGridFit
        sender.Font = New Font("Calibri", sn(10.0F), FontStyle.Bold)
        sender.AuxFont = New Font("Calibri", sn(10.0F), FontStyle.Regular)
        sender.ForeColor = Color.White
        sender.AuxForeColor = Color.LightGray
    End Sub

    ''' <summary>
    ''' All theme values are shared fields, set once when Skin or a nested class is first used.
    ''' Fields that call sn or copy another field take those values at that moment.
    ''' </summary>
    Public Class Skin
        ''' <summary>
        ''' On a form that uses this as TransparencyKey, every pixel painted in exactly this colour
        ''' becomes see-through. Artwork should not use it.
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
        Public Shared Gray As Color = Color.FromArgb(146, 148, 151)
        Public Shared MidGray As Color = Color.FromArgb(128, 129, 132)
        Public Shared DarkGray As Color = Color.FromArgb(98, 99, 102)
        Public Shared FuncGray As Color = Color.FromArgb(80, 80, 80)
        Public Shared DarkestGray As Color = Color.FromArgb(60, 60, 60)
        Public Shared PullDownGray As Color = Color.FromArgb(50, 50, 50)
        Public Shared LightBlack As Color = Color.FromArgb(35, 31, 32)
        Public Shared Black As Color = Color.FromArgb(10, 10, 11)
        Public Shared LightestWhite As Color = Color.FromArgb(250, 250, 250)
        Public Shared LightWhite As Color = Color.FromArgb(220, 220, 220)
        Public Shared DisabledColor As Color = Color.FromArgb(208, 210, 211)
        Public Shared DarkDisabledColor As Color = DarkestGray

        Public Shared ForceDarkBackground As Boolean = False
        Public Shared DefaultLinkLineWidth As Integer = sn(7)

        ''' <summary>
        ''' Builds a two-stop border blend. Leaving bc2 as Nothing gives a solid bc border.
        ''' </summary>
        Public Shared Function BorderColor(ByVal bc As Color, Optional ByVal bc2 As Color = Nothing) As DaltaraControl.daltaRa_ColorBlend
            If bc2 = Nothing Then bc2 = bc
            Dim BorderColorBlend As New DaltaraControl.daltaRa_ColorBlend(New Color() {bc, bc2}, New Single() {0.0F, 1.0F})
            Return BorderColorBlend
        End Function

        Public Class daltaRaLogo
            Public Shared Orange As Color = Color.FromArgb(252, 163, 17)
            Public Shared Blue As Color = Color.FromArgb(0, 40, 104)
            Public Shared Gray As Color = Color.FromArgb(127, 127, 127)
        End Class

#Region " Backgrounds "
        Public Class Background
            Public Shared FramePos_top As Integer = 0
            Public Shared FramePos_left As Integer = 0
            Public Shared FramePos_right As Integer = 0
            Public Shared FramePos_bottom As Integer = 0
            Public Shared FrameSize_Height As Integer = 0
            Public Shared FrameSize_Width As Integer = 0
            Public Shared Frame_BorderWidth As Integer = 0

            ''' <summary>
            ''' The radius is fixed when Background is first used. SetFrameSize does not change it.
            ''' </summary>
            Private Shared m_Frame_Corners As CornersProperty = New CornersProperty(sn(23))
            Public Shared ReadOnly Property Frame_Corners As CornersProperty
                Get
                    Return m_Frame_Corners
                End Get
            End Property

            Public Class Logo
                Public Shared Logo_BackgroundImage As Image = My.Resources.daltaRa_Inst
                Public Shared Logo_BackgroundImageLayout As ImageLayout = ImageLayout.Zoom
                Public Shared Logo_Corners As CornersProperty = New CornersProperty(20)

                ''' <summary>
                ''' Depends on FramePos_top, so it is only meaningful after SetFrameSize. Before
                ''' that it is -sn(40). With FramePos_top 65 and sn(40) at 40 it is 25.
                ''' </summary>
                Public Shared ReadOnly Property Logo_Height As Integer
                    Get
                        Return FramePos_top - sn(40)
                    End Get
                End Property
                Public Shared ReadOnly Property Logo_Width As Integer
                    Get
                        ' Keeps the image aspect ratio. A 200 x 100 image at height 25 gives width
                        ' 50; the result is rounded to Integer.
                        Return Logo_Height * (Logo_BackgroundImage.Width / Logo_BackgroundImage.Height)
                    End Get
                End Property
                Public Shared ReadOnly Property Logo_Left As Integer
                    Get
                        Return Header_New.buttonSpacing
                    End Get
                End Property
                Public Shared ReadOnly Property Logo_Top As Integer
                    Get
                        ' Centres the logo in the band above the frame, shifted down by the header
                        ' spacing. With spacing 10, FramePos_top 65 and height 25: 10 + 32.5 -
                        ' 12.5 = 30.
                        Return Header_New.buttonSpacing + FramePos_top / 2 - Logo_Height / 2
                    End Get
                End Property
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
            ''' Nothing selects the radial gradient in SetBackground_New. Set a path to an existing
            ''' image file to draw that image instead.
            ''' </summary>
            Public Shared BackGround_FilePath As String = Nothing

        End Class
#End Region

#Region " General "
        Public Class General
            Public Shared DisabledText As Color = DarkestGray
            Public Shared DisabledButton As Color = Color.DimGray
            Public Shared DisabledBorder As Color = DarkestGray
        End Class
#End Region

#Region " Header "
        Public Class Header
            Public Shared TextColor As Color = Color.Black
            Public Shared AuxTextColor As Color = LightBlack
            Public Shared buttonSize_new As Integer = sn(40)

            Public Shared buttonSpacing_new As Integer = sn(10)

        End Class
#End Region

#Region " Dialog "
        Public Class Dialog
            Public Shared DialogMessagePanel As Color = Color.FromArgb(128, 129, 150)
        End Class
#End Region

#Region " Information "
        Public Class Information
            Public Shared DialogPanel As Color = Orange
        End Class
#End Region

#Region " Login "
        Public Class Login
        End Class
#End Region

#Region " Tools "
        Public Class Tools
            Public Shared HLColor As Color = Color.RoyalBlue
        End Class
#End Region

#Region " Help "
        Public Class Help
            Public Shared FrameColor As Color = Color.FromArgb(128, 129, 150)
            ''' <summary>
            ''' A copy made when Help is first used. Later changes to Panels.PanelColor do not reach
            ''' it.
            ''' </summary>
            Public Shared PanelColor As Color = Panels.PanelColor
            Public Shared PanelBorderBlend As New DaltaraControl.daltaRa_ColorBlend(New Color() {Color.White, Color.White}, New Single() {0.0F, 1.0F})
            Public Shared PanelBorderWidth As Integer = sn(1)
            ''' <summary>
            ''' An Integer copy of the frame radius taken when Help is first used. It does not
            ''' follow later changes.
            ''' </summary>
            Public Shared PanelCornerRadius As Integer = Skin.Background.Frame_Corners.All

        End Class
#End Region

#Region " Panels "
        Public Class Panels
            Public Shared PanelColor As Color = DarkGray
            Public Shared PanelBorderBlendLight As DaltaraControl.daltaRa_ColorBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {LightWhite, LightWhite}, New Single() {0.0F, 1.0F})
            Public Shared PanelBorderBlendDark As DaltaraControl.daltaRa_ColorBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {DarkGray, DarkGray}, New Single() {0.0F, 1.0F})
            Public Shared PanelBorderBlendDarkest As DaltaraControl.daltaRa_ColorBlend = New DaltaraControl.daltaRa_ColorBlend(New Color() {DarkestGray, DarkestGray}, New Single() {0.0F, 1.0F})
            Public Shared PanelBorderWidth As Integer = sn(2)
            Public Shared PanelCornerRadius As Integer = sn(30)
        End Class
#End Region

#Region " PageMenu "
        Public Class PageMenu
            Public Shared FillColor As Color = Color.Transparent
            Public Shared Border_Blue As Color = daltaRaLogo.Blue
            Public Shared Border_Green As Color = Color.DarkGreen
            Public Shared Border_Orange As Color = daltaRaLogo.Orange
            Public Shared DisabledBorder As Color = Color.Black
            Public Shared HLBackColor As Color = Color.RoyalBlue
            Public Shared DisabledForeColor = DisabledColor
            Public Shared ForeColor As Color = LightBlack
            Public Shared SelectedForeColor As Color = LightestWhite
        End Class
#End Region

#Region " Function Buttons "
        Public Class FuncButtons
            Public Shared BackColor As Color = FuncGray
            Public Shared Border As Color = Orange
            Public Shared HLBackColor As Color = Skin.Green
            Public Shared ForeColor As Color = LightestWhite
            Public Shared AuxForeColor As Color = LightWhite
            Public Shared SelectedForeColor As Color = LightestWhite
            Public Shared SelectedAuxForeColor As Color = LightestWhite
        End Class
#End Region

#Region " Lists (combos etc) "
        Public Class List
            Public Shared Button As Color = DarkestGray
            Public Shared HLColor As Color = Green
            Public Shared HLColor_Disp As Color = Color.RoyalBlue
            Public Shared Border As Color = LightestWhite
            Public Shared HLBorder As Color = DarkestGray
            Public Shared ForeColor As Color = LightestWhite
            Public Shared AuxForeColor As Color = LightWhite
            Public Shared SelectedForeColor As Color = LightestWhite
            Public Shared SelectedAuxForeColor As Color = LightestWhite
        End Class
#End Region

#Region " Keyboard "
        Public Class KeyBoard
            Public Shared KB_BackColor As Color = Color.DarkGray
            Public Shared KB_Corners As New CornersProperty(sn(5))
            ''' <summary>
            ''' DarkGray darkened by 10% through ControlPaint.Dark gives the key face colour.
            ''' </summary>
            Public Shared KBKey_Color As Color = ControlPaint.Dark(Color.DarkGray, 0.1)
            Public Shared KBKey_Border As Color = LightGray
            Public Shared KBKey_BorderWidth As Integer = sn(2)
            Public Shared KBKey_TextMargin As Padding = New Padding(0, 0, sn(5), sn(5))
            Public Shared KBKey_TextAlign As ContentAlignment = ContentAlignment.BottomRight
            Public Shared kBKey_StdForeColor As Color = LightestWhite
            Public Shared kBKey_StdFont As Object = New Font("Arial", sn(15.0F), FontStyle.Regular)
            Public Shared kBKey_StdFuncForeColor As Color = Orange
            Public Shared kBKey_StdFuncFont As Object = New Font("Arial", sn(15.0F), FontStyle.Regular)
            Public Shared kBKey_StdLockFuncForeColor As Color = Orange
            Public Shared kBKey_StdLockFuncFont As Object = New Font("Arial", sn(15.0F), FontStyle.Regular)
            Public Shared KBKey_Highlight As Object = Green
            Public Shared kBKey_DisabledColor As Color = Color.FromArgb(130, 130, 130)
        End Class
#End Region

#Region " List Editor "
        Public Class ListEditor
            Public Shared SelectedTaskGroup As Color = DarkGray
            Public Shared SelectedWFTask As Color = DarkestGray
            Public Shared Panel As Color = SelectedTaskGroup
            Public Shared Button As Color = DarkestGray
            Public Shared ButtonBorder As Color = LightestWhite
            Public Shared HLTask As Color = Green
        End Class
#End Region

#Region " Deck Graphics "
        Public Class DeckGraphics
            Public Shared Deck_Monument As Color = Color.FromArgb(50, 50, 51)
            Public Shared Deck_Monument_Offset As Color = Color.FromArgb(40, 40, 41)
            Public Shared Deck_WhiteSatin As Color = Color.FromArgb(241, 241, 234)
            Public Shared Deck_MatArea As Color = Color.FromArgb(100, 100, 102)
            Public Shared Deck_Stripe As Color = Color.FromArgb(0, 181, 226)
            Public Shared Deck_Target As Color = Color.GreenYellow

        End Class
#End Region

#Region " WIP "
        Public Class ButAuthority
            Public Shared lineWidth As Integer = sn(2)
            Public Shared lineLengthPercent As Single = 0.1
            Public Shared startCap As System.Drawing.Drawing2D.LineCap = Drawing2D.LineCap.Round
            Public Shared endCap As System.Drawing.Drawing2D.LineCap = Drawing2D.LineCap.Round
            Public Shared Ypos As Integer = sn(3)
            Public Shared lineColor As Color = Color.OrangeRed
        End Class
#End Region

    End Class

End Module
