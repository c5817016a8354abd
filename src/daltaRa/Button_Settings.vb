Imports daltaRa.eFont
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports daltaRa.Common
Imports daltaRa.Presentation
Imports daltaRa.Tasks.Common
Imports daltaRa.Connectivity
Imports daltaRa.Tasks.Shake

''' <summary>
''' Every Set_ routine takes an existing control and overwrites its look in place; nothing is
''' returned. Each call builds new blend objects, so two controls styled by the same routine do not
''' share a DaltaraControlClass instance. Set_StripButton, Set_TubeButton, Set_WFButton and
''' Set_WFButton_X read Width or Height, so those controls must be sized before the call.
''' </summary>
Module Button_Settings

    '------------------------------------------------------------------------------------------------
    ' This module is where all the settings for the main functional buttons are set. The buttons
    ' are customized directly in the form load section.
    ' you MUST set the Padding and Margin to zero if you want to see your button in the TableLayout 
    ' control. if not the button will appear smaller than it should be and align incorrectly
    '------------------------------------------------------------------------------------------------

#Region "Menu Buttons"

    ''' <summary>
    ''' Styles a page menu button. dir chooses which side gets sn(15) corners: Right rounds the two
    ''' right corners, Left the two left ones, Up the upper pair and Down the lower pair. None
    ''' rounds all four corners with sn(10). myColor picks the border blend: "B", "G" and "Y" are
    ''' fixed pairs, and any other string is read as a colour name, with MyColor2 as the second
    ''' colour.
    ''' </summary>
    Public Sub Set_PageMenuButton(ByVal sender As but_Button, ByVal dir As Declarations.ButtonDirection, _
                                  Optional ByVal myColor As String = "B", Optional ByVal MyColor2 As String = "Blue")
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            'color is specified in myColor
            If myColor = "B" Then
                .BorderFillBlend = New DaltaraControlClass(New Color() {Color.RoyalBlue, Color.Blue}, New Single() {0.0F, 1.0F})
            ElseIf myColor = "G" Then
                .BorderFillBlend = New DaltaraControlClass(New Color() {Color.GreenYellow, Color.Green}, New Single() {0.0F, 1.0F})
            ElseIf myColor = "Y" Then
                .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Yellow, Color.Orange}, New Single() {0.0F, 1.0F})
            Else
                ' Color.FromName does not throw on an unknown name. It returns a colour whose ARGB
                ' value is zero, which is fully transparent, so a misspelt name gives a border
                ' that shows nothing. MyColor2 is read only in this branch.
                .BorderFillBlend = New DaltaraControlClass(New Color() {Color.FromName(myColor), Color.FromName(MyColor2)}, New Single() {0.0F, 1.0F})
            End If
            ' A dir value outside these five cases leaves the corners as the control had them.
            Select Case dir
                Case Declarations.ButtonDirection.Right
                    .Corners.LowerLeft = sn(0)
                    .Corners.LowerRight = sn(15)
                    .Corners.UpperLeft = sn(0)
                    .Corners.UpperRight = sn(15)
                Case Declarations.ButtonDirection.Left
                    .Corners.LowerLeft = sn(15)
                    .Corners.LowerRight = sn(0)
                    .Corners.UpperLeft = sn(15)
                    .Corners.UpperRight = sn(0)
                Case Declarations.ButtonDirection.Up
                    .Corners.LowerLeft = sn(0)
                    .Corners.LowerRight = sn(0)
                    .Corners.UpperLeft = sn(15)
                    .Corners.UpperRight = sn(15)
                Case Declarations.ButtonDirection.Down
                    .Corners.LowerLeft = sn(15)
                    .Corners.LowerRight = sn(15)
                    .Corners.UpperLeft = sn(0)
                    .Corners.UpperRight = sn(0)
                Case Declarations.ButtonDirection.None
                    .Corners.LowerLeft = sn(10)
                    .Corners.LowerRight = sn(10)
                    .Corners.UpperLeft = sn(10)
                    .Corners.UpperRight = sn(10)
            End Select
          
            .FillType = but_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.RoyalBlue
            ' The path blend runs from white, to (105,105,105) at 0.1708185, to black. The light
            ' part is a thin band at the start of the blend and most of the span fades from grey
            ' to black.
            cs.iColor = New Color() {Color.FromArgb(255, 255, 255), _
                                                            Color.FromArgb(105, 105, 105), _
                                                            Color.FromArgb(0, 0, 0)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, _
                                                            Color.DarkBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.5F, 1.0F})
            .HLColorClickSolid = Color.RoyalBlue
            .DisColorFillBlend = New DaltaraControlClass(New Color() {Color.Black, _
                                                       Color.Black, _
                                                       Color.Black}, _
                                                        New Single() {0.0F, 1.0F})
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial Narrow", sn(11), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Description panel: thin DarkGray border, transparent fill and Scroll highlight style. Text
    ''' is cleared.
    ''' </summary>
    Public Sub Set_pnlDesc(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.Scroll
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = 1
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.DarkGray, Color.DarkGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)

            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, _
                                                            Color.RoyalBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextShadowShow = False
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Dark control button: a white-to-grey sn(1) border, sn(5) corners and a near-black linear
    ''' fill. It uses small sn(8) text and disabled text in Gray.
    ''' </summary>
    Public Sub Set_ControlsButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(5)
            .FillType = but_Button.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.RoyalBlue
            ' The first 90% of the blend runs from (50,50,50) down to (20,20,20), and the last 10%
            ' stays at (20,20,20).
            cs.iColor = New Color() {Color.FromArgb(50, 50, 50), _
                                     Color.FromArgb(20, 20, 20), _
                                     Color.FromArgb(20, 20, 20)}
            cs.iPoint = New Single() {0.0F, 0.9F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.RoyalBlue, _
                                                               Color.Aqua, _
                                                               Color.White}, _
                                                               New Single() {0.0F, 0.5F, 1.0F})
            .HLColorClickSolid = Color.RoyalBlue
            .DisColorFillBlend = New DaltaraControlClass(New Color() {Color.FromArgb(10, 10, 10), _
                                                           Color.Black, _
                                                           Color.Black}, _
                                                            New Single() {0.0F, 1.0F})
            .DisabledTextCol = Color.Gray
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(0))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial Narrow", sn(8), FontStyle.Regular)
            .ForeColor = Color.White
            .AuxSpacePercent = 0
        End With
    End Sub

    ''' <summary>
    ''' RC_Simple_Button form of the description panel. It has a white-to-LightGray sn(1) border,
    ''' and TextShadowShow is not set.
    ''' </summary>
    Public Sub Set_AsAxis(ByVal sender As RC_Simple_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = RC_Simple_Button.eShape.Rectangle
            .Style = RC_Simple_Button.eStyle.Panel
            .HLStyle = RC_Simple_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)

            .FillType = RC_Simple_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, _
                                                            Color.RoyalBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Styles a list button whose border, fill blend and highlight line follow GrColor. The border
    ''' blend and fill blend are not set in this With block. They come only from the
    ''' Set_TubeEditButtonColor call at the end; without that call they stay as the control had
    ''' them.
    ''' </summary>
    Public Sub Set_TubeEditButton(ByVal sender As List_Button, ByVal GrColor As Color)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = List_Button.eShape.Rectangle
            .Style = List_Button.eStyle.Task
            .HLStyle = List_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical

            .Corners.LowerLeft = sn(10)
            .Corners.LowerRight = sn(10)
            .Corners.UpperLeft = sn(0)
            .Corners.UpperRight = sn(0)

            .Linepos = List_Button.Line_Pos.Top
            .HLColor = GrColor
            .FillType = List_Button.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 6)
            .FocalPoints.CenterPointX = 0.5
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.97
            .FocalPoints.FocusPointY = 0.7
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
                                                       New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .TextShadowShow = False
            .AuxText = ""

            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(1), sn(4), sn(1), sn(4))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Calibri", sn(10), FontStyle.Bold)
            .ForeColor = Color.White
        End With

        Set_TubeEditButtonColor(sender, GrColor)
    End Sub
    ''' <summary>
    ''' Recolours a button already styled by Set_TubeEditButton without resetting anything else.
    ''' Only the border blend and the fill blend change. HLColor keeps the colour from the first
    ''' styling, so a full colour change also needs HLColor set.
    ''' </summary>
    Public Sub Set_TubeEditButtonColor(ByVal sender As List_Button, ByVal GrColor As Color)
        Dim cs As New DaltaraControlClass
        With sender
          
            .BorderFillBlend = New DaltaraControlClass(New Color() {GrColor, GrColor}, New Single() {0.0F, 1.0F})
            ' The fill is black for the first tenth of the blend, then fades from black to GrColor
            ' over the remaining 0.9.
            cs.iColor = New Color() {Color.Black, _
                                  Color.Black, _
                                  GrColor}
            cs.iPoint = New Single() {0.0F, 0.1F, 1.0F}
            .ColorFillBlend = cs

        End With
    End Sub

    ''' <summary>
    ''' but_Button form of Set_TubeEditButton, with the GrColor border and blend set inline rather
    ''' than through Set_TubeEditButtonColor. Text sits at the bottom centre rather than the middle,
    ''' and Linepos and HLColor are not set.
    ''' </summary>
    Public Sub Set_TubeEditButton2(ByVal sender As but_Button, ByVal GrColor As Color)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {GrColor, GrColor}, New Single() {0.0F, 1.0F})

            .Corners.LowerLeft = sn(10)
            .Corners.LowerRight = sn(10)
            .Corners.UpperLeft = sn(0)
            .Corners.UpperRight = sn(0)
            .FillType = but_Button.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.Black, _
                                  Color.Black, _
                                  GrColor}
            cs.iPoint = New Single() {0.0F, 0.1F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 0.5
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.97
            .FocalPoints.FocusPointY = 0.7
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
                                                       New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .TextShadowShow = False
            .AuxText = ""
            .TextAlign = ContentAlignment.BottomCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Calibri", sn(10), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' Dark solid button with a yellow-to-orange border and sn(10) corners. The press highlight
    ''' runs from black through dark red to red. BackColor is Transparent, so the area outside the
    ''' rounded corners shows what lies behind the button.
    ''' </summary>
    Public Sub Set_RedButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Yellow, Color.Orange}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(10)
            .BackColor = Color.Transparent
            .FillType = but_Button.eFillType.Solid
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(20, 20, 20)
            cs.iColor = New Color() {Color.White, _
                                 Color.Red, _
                                 Color.Black}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClickSolid = Color.FromArgb(50, 50, 50)
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.DarkRed, Color.Red}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .Image = Nothing
            .ImageAlign = ContentAlignment.MiddleCenter
            .ImageIndex = 0
            .ImageSize = New Size(16, 16)
            .SideImage = Nothing
            .SideImageAlign = ContentAlignment.MiddleLeft
            .SideImageSize = New Size(48, 48)
            ' Every control passed here keeps its own Name and TabIndex.
            .Name = sender.Name
            .TabIndex = sender.TabIndex
        End With
    End Sub
    ''' <summary>
    ''' Sets only border, corner, fill and text values on an RC_TaskPanel. Shape, style, fill type
    ''' and blends are left as the control already had them.
    ''' </summary>
    Public Sub Set_RackIDButton(ByVal sender As RC_TaskPanel)
        Dim cs As New DaltaraControlClass
        With sender
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .Corners.All = sn(5)

            .ColorFillSolid = Color.FromArgb(20, 20, 20)
            .Text = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .Image = Nothing
            .ImageAlign = ContentAlignment.MiddleCenter
            .ImageIndex = 0
            .ImageSize = New Size(16, 16)
            ' Keeps the panel's own Name and TabIndex, as Set_RedButton does.
            .Name = sender.Name
            .TabIndex = sender.TabIndex
        End With
    End Sub
    ''' <summary>
    ''' Borderless, square-cornered button with a transparent fill. The only colour on press is the
    ''' RoyalBlue solid highlight.
    ''' </summary>
    Public Sub Set_RackIDButton_2(ByVal sender As but_SimpleButton)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_SimpleButton.eShape.Rectangle
            .Style = but_SimpleButton.eStyle.Button
            .HLStyle = but_SimpleButton.eHLStyle.Normal

            .Padding = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0

            .Corners.All = 0
            .FillType = but_SimpleButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClickSolid = Color.RoyalBlue
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .Image = Nothing
            .ImageAlign = ContentAlignment.MiddleCenter
            .ImageIndex = 0
            .ImageSize = New Size(16, 16)
            ' Keeps the button's own Name and TabIndex, as Set_RedButton does.
            .Name = sender.Name
            .TabIndex = sender.TabIndex
        End With
    End Sub
    ''' <summary>
    ''' Function button with a yellow-to-orange border and sn(10) corners. The gold-toned path blend
    ''' is the same one Set_StripButton uses. When disabled, the border shows the
    ''' LightGray-to-DarkGray blend.
    ''' </summary>
    Public Sub Set_FunctionButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Yellow, Color.Orange}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(10)
            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGray, Color.DarkGray}, New Single() {0.0F, 1.0F})
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            cs.iColor = New Color() {Color.White, _
                                    Color.FromArgb(165, 125, 0), _
                                    Color.Black}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            .FillType = but_Button.eFillType.GradientPath
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 0.5
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .Image = Nothing
            .ImageAlign = ContentAlignment.MiddleCenter
            .ImageIndex = 0
            .ImageSize = New Size(16, 16)
            .SideImage = Nothing
            .SideImageAlign = ContentAlignment.MiddleLeft
            .SideImageSize = New Size(48, 48)
            ' Keeps the button's own Name and TabIndex, as Set_RedButton does.
            .Name = sender.Name
            .TabIndex = sender.TabIndex
        End With
    End Sub

    ''' <summary>
    ''' Dialog button with a white border, sn(15) corners and a light grey to dark blue path blend.
    ''' The press highlight runs from black through orange to yellow.
    ''' </summary>
    Public Sub Set_DialogButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(15)
            .FillType = but_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.LightGray, _
                                     Color.MediumBlue, _
                                     Color.DarkBlue}
            cs.iPoint = New Single() {0.0F, 0.5F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.Orange, Color.Yellow}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(12.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Tab button: sn(20) upper corners and square lower corners. The linear blend goes from
    ''' BlueViolet to black by 0.2 and stays black to the end.
    ''' </summary>
    Public Sub Set_TabButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.BlueViolet, Color.BlueViolet}, New Single() {0.0F, 1.0F})
            .Corners.UpperLeft = sn(20)
            .Corners.UpperRight = sn(20)
            .Corners.LowerLeft = sn(0)
            .Corners.LowerRight = sn(0)
            .FillType = but_Button.eFillType.GradientLinear

            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.BlueViolet
            cs.iColor = New Color() {Color.BlueViolet, _
                                     Color.Black, _
                                     Color.Black}
            cs.iPoint = New Single() {0.0F, 0.2F, 1.0F}
            .ColorFillBlend = cs
          
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Violet, Color.BlueViolet, Color.BlueViolet}, New Single() {0.0F, 0.5F, 1.0F})
            .HLColorClickSolid = Color.BlueViolet
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(12.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' Identical to Set_KBStdFunctionButton except that HLStyle is List rather than Normal. A
    ''' change to the look of one must be copied to the other.
    ''' </summary>
    Public Sub Set_KBLockFunctionButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.FromArgb(20, 20, 20), Color.Black, _
                                                                  Color.Black}, _
                                                     New Single() {0.0F, 0.6F, 1.0F})
            .Corners.All = sn(5)
            .FillType = but_Button.eFillType.GradientPath
            .ColorFillSolid = Color.Gray
            ' The last stop is fully transparent, so one end of the path blend carries no colour
            ' of its own. Set_KBStandardButton_KB ends on DarkGray instead and is opaque
            ' throughout.
            cs.iColor = New Color() {Color.White, _
                                    Color.LightGray, _
                                    Color.Transparent}
            cs.iPoint = New Single() {0.0F, 0.05F, 1.0F}
            .ColorFillBlend = cs

            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            ' Alpha 150 of 255 makes each press colour about 59% opaque.
            .HLColorClick = New DaltaraControlClass(New Color() {Color.FromArgb(150, Color.Black), _
                                                               Color.FromArgb(150, Color.DarkBlue), _
                                                               Color.FromArgb(150, Color.RoyalBlue)}, _
                                                               New Single() {0.0F, 0.5F, 1.0F})

            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.Firebrick
        End With
    End Sub
    ''' <summary>
    ''' Standard keyboard key. HLStyle is KeyBoard, the border width is sn(1) against sn(2) on the
    ''' function keys, and the text is black rather than firebrick.
    ''' </summary>
    Public Sub Set_KBStandardButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.KeyBoard
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.FromArgb(20, 20, 20), Color.Black, _
                                                                  Color.Black}, _
                                                     New Single() {0.0F, 0.6F, 1.0F})
            .Corners.All = sn(5)
            .FillType = but_Button.eFillType.GradientPath
            .ColorFillSolid = Color.Gray
            cs.iColor = New Color() {Color.White, _
                                    Color.LightGray, _
                                    Color.Transparent}
            cs.iPoint = New Single() {0.0F, 0.05F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            ' Same 150-of-255 alpha, about 59% opaque, as the other keyboard presets.
            .HLColorClick = New DaltaraControlClass(New Color() {Color.FromArgb(150, Color.Black), _
                                                               Color.FromArgb(150, Color.DarkBlue), _
                                                               Color.FromArgb(150, Color.RoyalBlue)}, _
                                                               New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.Black
        End With
    End Sub

    ''' <summary>
    ''' Keyboard function key with firebrick text and an sn(2) border. It has the same fill, border
    ''' and press colours as Set_KBLockFunctionButton and Set_KBStandardButton.
    ''' </summary>
    Public Sub Set_KBStdFunctionButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.FromArgb(20, 20, 20), Color.Black, _
                                                                  Color.Black}, _
                                                     New Single() {0.0F, 0.6F, 1.0F})
            .Corners.All = sn(5)
            .FillType = but_Button.eFillType.GradientPath
            .ColorFillSolid = Color.Gray
            cs.iColor = New Color() {Color.White, _
                                    Color.LightGray, _
                                    Color.Transparent}
            cs.iPoint = New Single() {0.0F, 0.05F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            ' Same 150-of-255 alpha, about 59% opaque, as the other keyboard presets.
            .HLColorClick = New DaltaraControlClass(New Color() {Color.FromArgb(150, Color.Black), _
                                                               Color.FromArgb(150, Color.DarkBlue), _
                                                               Color.FromArgb(150, Color.RoyalBlue)}, _
                                                               New Single() {0.0F, 0.5F, 1.0F})
           
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.Firebrick
        End With
    End Sub
#End Region

#Region "Strip Buttons"

    ' Sets the style of For strip buttons.
    Public Sub Set_StripButton(ByVal sender As but_Button, ByVal HPos As Declarations.StripButPos, _
                               ByVal rad As Integer)
        ' Styles one button of a strip of adjoining buttons. HPos picks which corners get radius
        ' rad, so only the outer corners of the end buttons are rounded and middle buttons are
        ' square. A single button gets rad on all four corners.
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Yellow, Color.Orange}, New Single() {0.0F, 1.0F})
            ' Keeps the radius below half the height. Example: Height 40 and rad 25 give CInt(20)
            ' - 1 = 19. A rad of exactly half the height, 20 here, is not greater and is kept.
            ' With an odd Height of 41, CInt(20.5) rounds to even, 20, so the radius becomes 19.
            ' The check reads Height at the time of the call, so give the button its final size
            ' first.
            If rad > sender.Height / 2 Then rad = CInt(sender.Height / 2) - 1
            If HPos = Declarations.StripButPos.SingleHorizontalBut Or _
                    HPos = Declarations.StripButPos.SingleVerticalBut Then
                ' The CornersProperty arguments follow one pattern across these cases.
                ' Horizontal_Left rounds the first and third, Horizontal_Right the second and
                ' fourth, Vertical_Top the third and fourth, and Vertical_Bottom the first and
                ' second.
                .Corners = New CornersProperty(rad, rad, rad, rad)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Left Then
                .Corners = New CornersProperty(rad, 0, rad, 0)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Mid Or _
                    HPos = Declarations.StripButPos.Vertical_Mid Then
                ' Middle buttons of both strip directions have four square corners, so
                ' neighbouring buttons meet on straight edges.
                .Corners = New CornersProperty(0, 0, 0, 0)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Right Then
                .Corners = New CornersProperty(0, rad, 0, rad)
            ElseIf HPos = Declarations.StripButPos.Vertical_Top Then
                .Corners = New CornersProperty(0, 0, rad, rad)
            ElseIf HPos = Declarations.StripButPos.Vertical_Bottom Then
                .Corners = New CornersProperty(rad, rad, 0, 0)
            End If
            .DisColorFillBlend = New DaltaraControlClass(New Color() {Color.Black, Color.Black, Color.Black}, New Single() {0.0F, 1.0F})

            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
                                                 New Single() {0.0F, 0.5F, 1.0F})
            cs.iColor = New Color() {Color.White, _
                                  Color.FromArgb(165, 125, 0), _
                                  Color.Black}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillSolid = Color.Gold
            .ColorFillBlend = cs
            .FillType = but_Button.eFillType.GradientPath
            ' Set up the focal point to be in the top right
            If HPos = Declarations.StripButPos.Horizontal_Mid Or _
                HPos = Declarations.StripButPos.SingleHorizontalBut Then
                ' Horizontal_Mid and SingleHorizontalBut put CenterPointX at 0.5. The end buttons,
                ' Vertical_Top and SingleVerticalBut use 1.0. Vertical_Mid and Vertical_Bottom
                ' move CenterPointY to 0.1 and raise FocusPointY.
                .FocalPoints.CenterPointX = 0.5F
                .FocalPoints.CenterPointY = 1.0F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 0.7096774F
            ElseIf HPos = Declarations.StripButPos.Horizontal_Left Then
                .FocalPoints.CenterPointX = 1.0F
                .FocalPoints.CenterPointY = 1.0F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 0.7096774F
            ElseIf HPos = Declarations.StripButPos.Horizontal_Right Then
                .FocalPoints.CenterPointX = 1.0F
                .FocalPoints.CenterPointY = 1.0F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 0.7096774F
            ElseIf HPos = Declarations.StripButPos.Vertical_Mid Then
                .FocalPoints.CenterPointX = 1.0F
                .FocalPoints.CenterPointY = 0.1F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 1.0F
            ElseIf HPos = Declarations.StripButPos.Vertical_Top Or _
                    HPos = Declarations.StripButPos.SingleVerticalBut Then
                .FocalPoints.CenterPointX = 1.0F
                .FocalPoints.CenterPointY = 1.0F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 0.7096774F
            ElseIf HPos = Declarations.StripButPos.Vertical_Bottom Then
                .FocalPoints.CenterPointX = 1.0F
                .FocalPoints.CenterPointY = 0.1F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 0.9F
            End If

            .HLColorClickSolid = Color.RoyalBlue
            .TextShadowShow = False
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.BottomCenter
            .TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(12.0), FontStyle.Regular)
            .ForeColor = Color.White
            .AuxSpacePercent = 0
            .Padding = New Padding(0)
            .Margin = New Padding(0)
        End With
    End Sub

    Public Sub Set_VertStripButton(ByVal sender As RC_Simple_Button, ByVal HPos As Declarations.StripButPos, _
                            ByVal rad As Integer)
        ' Same corner and focal-point rules as Set_StripButton, for an RC_Simple_Button. Here rad
        ' is used exactly as passed, with no limit against the height. The bottom text margin is
        ' sn(4) rather than sn(2).
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = RC_Simple_Button.eShape.Rectangle
            .HLStyle = RC_Simple_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Yellow, Color.Orange}, New Single() {0.0F, 1.0F})
            If HPos = Declarations.StripButPos.SingleHorizontalBut Or _
                    HPos = Declarations.StripButPos.SingleVerticalBut Then
                .Corners = New CornersProperty(rad, rad, rad, rad)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Left Then
                .Corners = New CornersProperty(rad, 0, rad, 0)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Mid Or _
                    HPos = Declarations.StripButPos.Vertical_Mid Then
                .Corners = New CornersProperty(0, 0, 0, 0)
            ElseIf HPos = Declarations.StripButPos.Horizontal_Right Then
                .Corners = New CornersProperty(0, rad, 0, rad)
            ElseIf HPos = Declarations.StripButPos.Vertical_Top Then
                .Corners = New CornersProperty(0, 0, rad, rad)
            ElseIf HPos = Declarations.StripButPos.Vertical_Bottom Then
                .Corners = New CornersProperty(rad, rad, 0, 0)
            End If

            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGray, Color.DarkGray}, New Single() {0.0F, 1.0F})
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
                                                 New Single() {0.0F, 0.5F, 1.0F})
            cs.iColor = New Color() {Color.White, _
                                   Color.FromArgb(165, 125, 0), _
                                   Color.Black}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            .FillType = RC_Simple_Button.eFillType.GradientPath
            If HPos = Declarations.StripButPos.Horizontal_Mid Or _
                HPos = Declarations.StripButPos.SingleHorizontalBut Then
                .FocalPoints.CenterPointX = 0.5F
                .FocalPoints.CenterPointY = 1.0F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 0.7096774F
            ElseIf HPos = Declarations.StripButPos.Horizontal_Left Then
                .FocalPoints.CenterPointX = 1.0F
                .FocalPoints.CenterPointY = 1.0F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 0.7096774F
            ElseIf HPos = Declarations.StripButPos.Horizontal_Right Then
                .FocalPoints.CenterPointX = 1.0F
                .FocalPoints.CenterPointY = 1.0F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 0.7096774F
            ElseIf HPos = Declarations.StripButPos.Vertical_Mid Then
                .FocalPoints.CenterPointX = 1.0F
                .FocalPoints.CenterPointY = 0.1F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 1.0F
            ElseIf HPos = Declarations.StripButPos.Vertical_Top Or _
                    HPos = Declarations.StripButPos.SingleVerticalBut Then
                .FocalPoints.CenterPointX = 1.0F
                .FocalPoints.CenterPointY = 1.0F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 0.7096774F
            ElseIf HPos = Declarations.StripButPos.Vertical_Bottom Then
                .FocalPoints.CenterPointX = 1.0F
                .FocalPoints.CenterPointY = 0.1F
                .FocalPoints.FocusPointX = 0.972973F
                .FocalPoints.FocusPointY = 0.9F
            End If

            .HLColorClickSolid = Color.RoyalBlue
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.BottomCenter
            .TextMargin = New Padding(sn(2), sn(2), sn(2), sn(4))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(12.0), FontStyle.Regular)
            .ForeColor = Color.White
            .AuxSpacePercent = 0
            .Padding = New Padding(0)
            .Margin = New Padding(0)
        End With
    End Sub
    ' Sets the style of header buttons
    Public Sub Set_HeaderButton(ByVal sender As but_Button, ByVal HPos As Declarations.StripButPos, _
                                ByVal VPos As Declarations.StripButPos, ByVal rad As Integer)
        ' Styles a header button in a grid of headers. VPos says whether its row is the top or the
        ' bottom one, and HPos says where the button sits in that row. Only corners on the outer
        ' edge of the grid get radius rad: a top row rounds upper corners and a bottom row rounds
        ' lower ones.
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = False
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0F, 1.0F})
            ' Both VPos branches set the same blend and the same focal points; only the corners
            ' differ. A change to the colours or the focus must be made in both branches.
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
                cs.iColor = New Color() {Color.White, _
                                        Color.Gray, _
                                        Color.DarkGray}
                cs.iPoint = New Single() {0.0F, 0.5F, 1.0F}
                If HPos = Declarations.StripButPos.Horizontal_Mid Or _
                HPos = Declarations.StripButPos.SingleHorizontalBut Then
                    .FocalPoints.CenterPointX = 0.5F
                    .FocalPoints.CenterPointY = 1.0F
                    .FocalPoints.FocusPointX = 0.972973F
                    .FocalPoints.FocusPointY = 0.3F
                ElseIf HPos = Declarations.StripButPos.Horizontal_Left Then
                    .FocalPoints.CenterPointX = 1.0F
                    .FocalPoints.CenterPointY = 1.0F
                    .FocalPoints.FocusPointX = 0.972973F
                    .FocalPoints.FocusPointY = 0.3F
                ElseIf HPos = Declarations.StripButPos.Horizontal_Right Then
                    .FocalPoints.CenterPointX = 1.0F
                    .FocalPoints.CenterPointY = 1.0F
                    .FocalPoints.FocusPointX = 0.972973F
                    .FocalPoints.FocusPointY = 0.3F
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
                cs.iColor = New Color() {Color.White, _
                                        Color.Gray, _
                                        Color.DarkGray}
                cs.iPoint = New Single() {0.0F, 0.5F, 1.0F}
                If HPos = Declarations.StripButPos.Horizontal_Mid Or _
                    HPos = Declarations.StripButPos.SingleHorizontalBut Then
                    .FocalPoints.CenterPointX = 0.5F
                    .FocalPoints.CenterPointY = 1.0F
                    .FocalPoints.FocusPointX = 0.972973F
                    .FocalPoints.FocusPointY = 0.3F
                ElseIf HPos = Declarations.StripButPos.Horizontal_Left Then
                    .FocalPoints.CenterPointX = 1.0F
                    .FocalPoints.CenterPointY = 1.0F
                    .FocalPoints.FocusPointX = 0.972973F
                    .FocalPoints.FocusPointY = 0.3F
                ElseIf HPos = Declarations.StripButPos.Horizontal_Right Then
                    .FocalPoints.CenterPointX = 1.0F
                    .FocalPoints.CenterPointY = 1.0F
                    .FocalPoints.FocusPointX = 0.972973F
                    .FocalPoints.FocusPointY = 0.3F
                End If
            End If

            .ColorFillBlend = cs
            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGray, Color.DarkGray}, New Single() {0.0F, 1.0F})
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .FillType = but_Button.eFillType.GradientPath
            .Text = ""
            .AuxText = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            ' A top text margin of sn(5) with MiddleCenter alignment places the text a little
            ' below the vertical middle.
            .TextMargin = New Padding(0, sn(5), 0, 0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(12.0), FontStyle.Bold)
            .ForeColor = Color.Black
        End With
    End Sub
    ''' <summary>
    ''' rad is applied to all four corners exactly as passed, with no limit against the height as
    ''' Set_StripButton has.
    ''' </summary>
    Public Sub Set_OptionButton(ByVal sender As but_Button, ByVal rad As Integer)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Yellow, Color.Orange}, New Single() {0.0F, 1.0F})
            .Corners = New CornersProperty(rad, rad, rad, rad)
            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGray, Color.DarkGray}, New Single() {0.0F, 1.0F})
            ' The press highlight stays black until about 0.17, then runs to DarkOrange.
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.Black, Color.DarkOrange}, New Single() {0.0F, 0.17081839F, 1.0F})
            cs.iColor = New Color() {Color.Orange, _
                                     Color.DarkOrange, _
                                     Color.Black}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            .FillType = but_Button.eFillType.GradientPath
            .FocalPoints.CenterPointX = 0.5F
            .FocalPoints.CenterPointY = 1.0F
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .Image = Nothing
            .ImageAlign = ContentAlignment.MiddleCenter
            .ImageIndex = 0
            .ImageSize = New Size(16, 16)
            .SideImage = Nothing
            .SideImageAlign = ContentAlignment.MiddleLeft
            .SideImageSize = New Size(48, 48)

        End With
    End Sub

#End Region

#Region "Task Buttons"

    ''' <summary>
    ''' Same settings as Set_TaskButton, for a List_Button, plus Aux2Hide False. Keep the two
    ''' routines in step. The right padding of sn(15) against sn(2) on the left leaves room at the
    ''' right edge, and the margin is sn(2) on every side rather than zero.
    ''' </summary>
    Public Sub Set_ConfirmGroupButton(ByVal sender As List_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = List_Button.eShape.Rectangle
            .Style = List_Button.eStyle.Task
            .HLStyle = List_Button.eHLStyle.List
            .Padding = New Padding(sn(2), 0, sn(15), 0)
            .Margin = New Padding(sn(2), sn(2), sn(2), sn(2))

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})

            .Corners.LowerLeft = sn(5)
            .Corners.LowerRight = sn(5)
            .Corners.UpperLeft = sn(5)
            .Corners.UpperRight = sn(5)
            .FillType = List_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.White, _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.FromArgb(10, 10, 10)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Blue, Color.RoyalBlue, Color.RoyalBlue}, _
                                             New Single() {0.0F, 1.0F})
            .HLColorClickSolid = Color.RoyalBlue
            .DisabledTextCol = Color.FromArgb(100, 100, 100)

            .TextShadowShow = False
            .Text = ""
            .Font = Font("Calibri", sn(13.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .AuxText = ""
            .AuxForeColor = Color.LightGray
            .AuxFont = Font("Calibri", sn(10.0), FontStyle.Regular)
            ' Main text, aux text at 50% and aux2 text at 25% share the button, each with its own
            ' font and colour.
            .AuxSpacePercent = 50
            .AuxTextMargin = New Padding(sn(2))
            .AuxTextAlign = ContentAlignment.MiddleCenter
            .Aux2Hide = False
            .Aux2Text = ""
            .Aux2ForeColor = Color.LightGoldenrodYellow
            .Aux2Font = Font("Calibri", sn(9.0), FontStyle.Regular)
            .Aux2SpacePercent = 25
            .Aux2TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .Aux2TextAlign = ContentAlignment.BottomCenter

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .TextImageRelation = TextImageRelation.Overlay

        End With
    End Sub

    ''' <summary>
    ''' Task button with three text areas: the main text, aux text with AuxSpacePercent 50, and aux2
    ''' text with Aux2SpacePercent 25. Aux2Hide is not set here, so it keeps the control's value;
    ''' Set_ConfirmGroupButton sets it False.
    ''' </summary>
    Public Sub Set_TaskButton(ByVal sender As but_TaskButton)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Task Group
        '   - List Button
        '       - jul 05 2012
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_TaskButton.eShape.Rectangle
            .Style = but_TaskButton.eStyle.Task
            .HLStyle = but_TaskButton.eHLStyle.List
            .Padding = New Padding(sn(2), 0, sn(15), 0)
            .Margin = New Padding(sn(2), sn(2), sn(2), sn(2))
         
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})

            .Corners.LowerLeft = sn(5)
            .Corners.LowerRight = sn(5)
            .Corners.UpperLeft = sn(5)
            .Corners.UpperRight = sn(5)
            .FillType = but_TaskButton.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.White, _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.FromArgb(10, 10, 10)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Blue, Color.RoyalBlue, Color.RoyalBlue}, _
                                             New Single() {0.0F, 1.0F})
            .HLColorClickSolid = Color.RoyalBlue
            .DisabledTextCol = Color.FromArgb(100, 100, 100)

            .TextShadowShow = False
            .Text = ""
            .Font = Font("Calibri", sn(13.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .AuxText = ""
            .AuxForeColor = Color.LightGray
            .AuxFont = Font("Calibri", sn(10.0), FontStyle.Regular)
            .AuxSpacePercent = 50
            .AuxTextMargin = New Padding(sn(2))
            .AuxTextAlign = ContentAlignment.MiddleCenter

            .Aux2Text = ""
            .Aux2ForeColor = Color.LightGoldenrodYellow
            .Aux2Font = Font("Calibri", sn(9.0), FontStyle.Regular)
            .Aux2SpacePercent = 25
            .Aux2TextMargin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .Aux2TextAlign = ContentAlignment.BottomCenter

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .TextImageRelation = TextImageRelation.Overlay
        End With
    End Sub

    ''' <summary>
    ''' Split display panel: white sn(2) border, sn(5) corners and a transparent fill, with bold
    ''' sn(13) text.
    ''' </summary>
    Public Sub Set_HSplitDisp(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Task
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0F, 1.0F})
            .Corners.LowerLeft = sn(5)
            .Corners.LowerRight = sn(5)
            .Corners.UpperLeft = sn(5)
            .Corners.UpperRight = sn(5)
            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.Blue, Color.RoyalBlue, Color.RoyalBlue}, _
                                             New Single() {0.0F, 1.0F})
            .HLColorClickSolid = Color.RoyalBlue
            .DisabledTextCol = Color.FromArgb(100, 100, 100)
            .TextShadowShow = False
            .Text = ""
            .AuxText = ""

            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))
            .AuxSpacePercent = 50
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = Font("Calibri", sn(13.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .AuxForeColor = Color.LightGray

        End With
    End Sub
    ''' <summary>
    ''' Up arrow drawn as a TriangleUp shape. It has a green border and a green linear blend that
    ''' stays close to Green until 0.83, then darkens.
    ''' </summary>
    Public Sub Set_UpArrowButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Style = but_Button.eStyle.Button
            .Shape = but_Button.eShape.TriangleUp
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGreen, Color.Green}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(2)
            .FillType = but_Button.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.LightGreen, Color.Green, Color.DarkGreen}
            cs.iPoint = New Single() {0.0F, 0.83F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.Green, Color.LightGreen}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' Arrow_Button form of the up arrow, with the same border and blend. No text or font is set.
    ''' </summary>
    Public Sub Set_UpArrowButton_2(ByVal sender As Arrow_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .ArrowDir = Arrow_Button.eArrow_Dir.Up
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGreen, Color.Green}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(2)
            .FillType = Arrow_Button.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            cs.iColor = New Color() {Color.LightGreen, Color.Green, Color.DarkGreen}
            cs.iPoint = New Single() {0.0F, 0.83F, 1.0F}
            .ColorFillBlend = cs
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.Green, Color.LightGreen}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
        End With
    End Sub
    Public Sub Set_DownArrowButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Style = but_Button.eStyle.Button
            .Shape = but_Button.eShape.TriangleDown
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGreen, Color.Green}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(2)
            .FillType = but_Button.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            ' The down arrow mirrors the up arrow: the colours are reversed and the middle stop is
            ' 0.17 = 1 - 0.83. The light end is therefore at the opposite edge.
            cs.iColor = New Color() {Color.DarkGreen, Color.Green, Color.LightGreen}
            cs.iPoint = New Single() {0.0F, 0.17F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.Green, Color.LightGreen}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' The left and right arrows reuse the up arrow's blend. Their border shade runs Horizontal
    ''' instead of Vertical.
    ''' </summary>
    Public Sub Set_LeftArrowButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Style = but_Button.eStyle.Button
            .Shape = but_Button.eShape.TriangleLeft
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Horizontal
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGreen, Color.Green}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(2)
            .FillType = but_Button.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.LightGreen, Color.Green, Color.DarkGreen}
            cs.iPoint = New Single() {0.0F, 0.83F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.Green, Color.LightGreen}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .Name = sender.Name
        End With
    End Sub
    ''' <summary>
    ''' Right arrow with the same border, fill and text settings as Set_LeftArrowButton; only Shape
    ''' differs.
    ''' </summary>
    Public Sub Set_RightArrowButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Style = but_Button.eStyle.Button
            .Shape = but_Button.eShape.TriangleRight
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Horizontal
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGreen, Color.Green}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(2)
            .FillType = but_Button.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.LightGreen, Color.Green, Color.DarkGreen}
            cs.iPoint = New Single() {0.0F, 0.83F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.Green, Color.LightGreen}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Paired with Set_DisActiveListBut. The active state drops the border and shows the link line.
    ''' HLState is left unchanged here.
    ''' </summary>
    Public Sub Set_ActiveListBut(ByVal sender As but_ListButton)
        With sender
            .BorderWidth = 0
            .BorderShow = False
            sender.LinkLineShow = True
        End With
    End Sub
    ''' <summary>
    ''' The inactive state clears HLState, restores an sn(1) border and hides the link line,
    ''' reversing Set_ActiveListBut.
    ''' </summary>
    Public Sub Set_DisActiveListBut(ByVal sender As but_ListButton)
        With sender
            .HLState = False
            .BorderWidth = sn(1)
            .BorderShow = True
            sender.LinkLineShow = False
        End With
    End Sub
#End Region

#Region "Module Buttons"

    ''' <summary>
    ''' Info panel that uses CornerSize instead of Corners. The main text is bold light grey on the
    ''' left and the aux text is white, in the leftRight text style.
    ''' </summary>
    Public Sub Set_Info(ByVal sender As pnl_SimpleText)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Info Group
        '   - Info Button
        '       - oct 4 2012
        ' -------------------------------------------------------------------------

        With sender
            .Padding = New Padding(0)
            .CornerSize = sn(5)
            .ColorFillSolid = Color.Black
            .Textpos = pnl_SimpleText.eTextPos.middle
            .TextStyle = pnl_SimpleText.eTextStyle.leftRight
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleLeft
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Calibri", sn(10.0!), FontStyle.Bold)
            .AuxFont = Font("Calibri", sn(10.0!), FontStyle.Regular)
            .ForeColor = Color.LightGray
            .AuxForeColor = Color.White
        End With
    End Sub

    ' Styles main menu buttons
    Public Sub Set_MainMenuButton(ByVal sender As but_Button)
        ' Main menu button. Diagonally opposite corners share a radius: sn(30) upper left and
        ' lower right, sn(10) on the other two.
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(3)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.DarkRed, Color.DarkRed}, New Single() {0.0F, 1.0F})
            .BorderShow = True
            .BorderWidth = sn(3)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.RoyalBlue, Color.Blue}, New Single() {0.0F, 1.0F})

            .Corners.LowerLeft = sn(10)
            .Corners.LowerRight = sn(30)
            .Corners.UpperLeft = sn(30)
            .Corners.UpperRight = sn(10)
            .FillType = but_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.White, _
                                   Color.FromArgb(105, 105, 230), _
                                   Color.FromArgb(105, 105, 180), Color.Black}
            ' Four colours and four stops, at 0, 0.3, 0.5 and 1. The press highlight below uses
            ' the same four positions.
            cs.iPoint = New Single() {0.0F, 0.3F, 0.5F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.856774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Black, Color.DarkBlue, Color.Blue, Color.RoyalBlue}, _
                                             New Single() {0.0F, 0.3F, 0.5F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.BottomCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(14.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' List-highlight button with a white-to-grey border, nearly square sn(1) corners and a
    ''' white-to-black linear blend.
    ''' </summary>
    Public Sub Set_XListButton(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Tool Design
        '   - X List Button
        '       - july 02 2013
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)
            .FillType = but_Button.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.Yellow
            cs.iColor = New Color() {Color.FromArgb(255, 255, 255), _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.FromArgb(0, 0, 0)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Calibri", sn(12), FontStyle.Regular)
            .ForeColor = Color.White
        End With
    End Sub


    ''' <summary>
    ''' Report button laid out like Set_TaskButton. No AuxFont and no Aux2 values are set, so those
    ''' keep whatever the control already had.
    ''' </summary>
    Public Sub Set_ReportButton(ByVal sender As RC_Report_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Report Group
        '   - Report Button
        '       - jul 05 2012
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = RC_Report_Button.eShape.Rectangle
            .Style = RC_Report_Button.eStyle.Task
            .HLStyle = RC_Report_Button.eHLStyle.List
            ' The top and bottom padding is half of SystemSettings.TaskSpacing, which does not go
            ' through sn the way the sides do. The division gives a Double that is rounded to
            ' Integer for Padding, to even on .5: TaskSpacing 10 gives 5, 5 gives 2, and 7 gives
            ' 4.
            .Padding = New Padding(sn(2), (SystemSettings.TaskSpacing / 2), sn(15), (SystemSettings.TaskSpacing / 2))
            .Margin = New Padding(sn(2), sn(2), sn(2), sn(2))
           
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})

            .Corners.LowerLeft = sn(5)
            .Corners.LowerRight = sn(5)
            .Corners.UpperLeft = sn(5)
            .Corners.UpperRight = sn(5)
            .FillType = RC_Report_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.White, _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.FromArgb(20, 20, 20)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Blue, Color.RoyalBlue, Color.RoyalBlue}, _
                                             New Single() {0.0F, 1.0F})
            .HLColorClickSolid = Color.RoyalBlue
            .DisabledTextCol = Color.FromArgb(100, 100, 100)

            .TextShadowShow = False
            .Text = ""
            .Font = Font("Calibri", sn(13.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(2))
            .AuxText = ""
            .AuxForeColor = Color.LightGray
            .AuxSpacePercent = 50
            .AuxTextMargin = New Padding(sn(2))
            .AuxTextAlign = ContentAlignment.MiddleCenter

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .TextImageRelation = TextImageRelation.Overlay

        End With
    End Sub

    ''' <summary>
    ''' List-highlight edit button with a white-to-LightGray border and sn(5) corners. Text is
    ''' centred in Arial Narrow, and disabled text is Gray.
    ''' </summary>
    Public Sub Set_EditListButton(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - ?
        '   - Edit List Button
        '       - jul 11 2012
        ' -------------------------------------------------------------------------

        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(5)
            .FillType = but_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.FromArgb(255, 255, 255), _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.FromArgb(0, 0, 0)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 1.0F})
            .DisabledTextCol = Color.Gray
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial Narrow", sn(12), FontStyle.Regular)
            .ForeColor = Color.White
        End With
    End Sub


    ''' <summary>
    ''' Same settings as the but_Button overload of Set_EditListButton above. Change both together,
    ''' or the two button types will no longer look alike.
    ''' </summary>
    Public Sub Set_EditListButton(ByVal sender As List_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - ?
        '   - Edit List Button
        '       - jul 11 2012
        ' -------------------------------------------------------------------------

        Dim cs As New DaltaraControlClass
        With sender
            .Shape = List_Button.eShape.Rectangle
            .Style = List_Button.eStyle.Button
            .HLStyle = List_Button.eHLStyle.List
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(5)
            .FillType = List_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.FromArgb(255, 255, 255), _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.FromArgb(0, 0, 0)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 1.0F})
            .DisabledTextCol = Color.Gray
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(2))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial Narrow", sn(12), FontStyle.Regular)
            .ForeColor = Color.White
        End With
    End Sub


    ''' <summary>
    ''' Variable editor row: solid dark fill, main text on the left and aux text on the right, with
    ''' AuxSpacePercent 30. The left text margin is sn(10).
    ''' </summary>
    Public Sub Set_EditVarsButton(ByVal sender As but_ListButton)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - ?
        '   - Edit Vars Button
        '       - jul 11 2012
        ' -------------------------------------------------------------------------

        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Vars
            .HLStyle = but_ListButton.eHLStyle.List
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(3)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(6)
            .FillType = but_ListButton.eFillType.Solid
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.FromArgb(255, 255, 255), _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.FromArgb(0, 0, 0)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .DisabledTextCol = Color.Gray
            .Text = ""
            .AuxText = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleLeft
            .TextImageRelation = TextImageRelation.Overlay

            .TextMargin = New Padding(sn(10), sn(2), sn(5), sn(2))
            .AuxSpacePercent = 30
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Calibri", sn(11), FontStyle.Regular)
            .AuxFont = Font("Calibri", sn(11), FontStyle.Bold)
            .ForeColor = Color.White
            .AuxForeColor = Color.White
            .AuxTextAlign = ContentAlignment.MiddleRight
        End With
    End Sub

    ''' <summary>
    ''' User account row: a but_Button laid out like Set_EditVarsButton, with a path blend and a
    ''' sn(5) left text margin.
    ''' </summary>
    Public Sub Set_UserAccountButton(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - ?
        '   - Edit Vars Button
        '       - jul 11 2012
        ' -------------------------------------------------------------------------

        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Vars
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(6)
            .FillType = but_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.White, _
                                   Color.FromArgb(105, 105, 105), _
                                    Color.Black}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.DodgerBlue}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .DisabledTextCol = Color.Gray
            .Text = ""
            .AuxText = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleLeft
            .AuxTextAlign = ContentAlignment.MiddleRight

            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(5), 0, 0, 0)
            .AuxTextMargin = New Padding(0, 0, sn(5), 0)
            .AuxSpacePercent = 30
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Calibri", sn(10), FontStyle.Bold)
            .AuxFont = Font("Calibri", sn(10), FontStyle.Bold)
            .ForeColor = Color.White
            .AuxForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' File list row with a path blend. Its focal points sit at 0.99, 0.98 and 0.51 rather than the
    ''' usual 0.97 and 0.71.
    ''' </summary>
    Public Sub Set_FileListButton(ByVal sender As List_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - ?
        '   - Edit Vars Button
        '       - jul 11 2012
        ' -------------------------------------------------------------------------

        Dim cs As New DaltaraControlClass
        With sender
            .Shape = List_Button.eShape.Rectangle
            .Style = List_Button.eStyle.Vars
            .HLStyle = List_Button.eHLStyle.List
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.UpperLeft = sn(6)
            .Corners.LowerLeft = sn(6)
            .Corners.UpperRight = sn(6)
            .Corners.LowerRight = sn(6)
            .FillType = List_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            .DisabledTextCol = Color.Gray
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Aquamarine, Color.RoyalBlue, Color.DarkSlateBlue}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .ColorFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.FromArgb(105, 105, 105), Color.Black}, _
                                         New Single() {0.0F, 0.1708185F, 1.0F})
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 0.99
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.98
            .FocalPoints.FocusPointY = 0.5096774F
            .ColorFillSolid = Color.Black
            .HLColorClickSolid = Color.RoyalBlue
            .Text = ""
            .AuxText = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleLeft
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(10, 0, 0, 0)
            .AuxSpacePercent = 30
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(11), FontStyle.Bold)
            .AuxFont = Font("Arial Narrow", sn(9), FontStyle.Regular)
            .ForeColor = Color.White
            .AuxForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' Login field: solid black fill, small italic orange label and a large bold white aux text,
    ''' with AuxSpacePercent 65.
    ''' </summary>
    Public Sub Set_LoginButton(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Login
        '   - Edit Vars Button
        '       - Feb 24 2014
        ' -------------------------------------------------------------------------

        Dim cs As New DaltaraControlClass
        With sender

            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Task
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)

            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.LightSteelBlue, Color.SteelBlue}, New Single() {0.0F, 1.0F})
            .Corners.UpperLeft = sn(6)
            .Corners.LowerLeft = sn(6)
            .Corners.UpperRight = sn(6)
            .Corners.LowerRight = sn(6)
            .FillType = but_Button.eFillType.Solid
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical

            .DisabledTextCol = Color.Gray
            .HLColorClick = New DaltaraControlClass(New Color() {Color.Aquamarine, Color.RoyalBlue, Color.DarkSlateBlue}, _
                                                  New Single() {0.0F, 0.5F, 1.0F})
            .ColorFillBlend = New DaltaraControlClass(New Color() {Color.FromArgb(50, 50, 50), Color.FromArgb(40, 40, 40), Color.Black}, _
                                                     New Single() {0.0F, 0.5F, 1.0F})
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 0.99
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.98
            .FocalPoints.FocusPointY = 0.5096774F
            .ColorFillSolid = Color.Black
            .HLColorClickSolid = Color.RoyalBlue
            .Text = ""
            .AuxText = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleLeft
            .AuxTextAlign = ContentAlignment.MiddleLeft
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(5, 0, 0, 0)
            .AuxTextMargin = New Padding(10, 0, 10, 0)
            ' The aux text takes 65% of the space, against 30 to 50 in the other two-text presets.
            .AuxSpacePercent = 65
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Calibri", sn(10), FontStyle.Italic)
            .AuxFont = Font("Calibri", sn(14), FontStyle.Bold)
            .ForeColor = Color.Orange
            .AuxForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Tool button: green border, nearly square corners and a grey path blend. Text is left-aligned
    ''' with sn(10) margins on both sides.
    ''' </summary>
    Public Sub Set_ToolButton(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Task
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.GreenYellow, Color.Green}, New Single() {0.0F, 1.0F})

            .Corners.All = sn(1)
            .FillType = but_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.FromArgb(255, 255, 255), _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.FromArgb(0, 0, 0)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 1.0F})
            .DisabledTextCol = Color.Gray
            .Text = ""
            .AuxText = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleLeft
            .TextImageRelation = TextImageRelation.Overlay
            
            .AuxSpacePercent = 40

            .TextMargin = New Padding(sn(10), 0, sn(10), 0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Calibri", sn(10), FontStyle.Regular)
            .AuxFont = Font("Calibri", sn(12), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Selection button with a horizontal linear fill. There is no right padding, and the text has
    ''' a right margin of sn(20) against sn(1) on the left.
    ''' </summary>
    Public Sub Set_SelButton(ByVal sender As List_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = List_Button.eShape.Rectangle
            .Style = List_Button.eStyle.Task
            .HLStyle = List_Button.eHLStyle.List
            .Padding = New Padding(0)
            .Padding = New Padding(sn(1), sn(1), 0, sn(1))
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.DarkGray, Color.DarkGray}, New Single() {0.0F, 1.0F})
            .FillType = List_Button.eFillType.GradientLinear
            .FillTypeLinear = Drawing2D.LinearGradientMode.Horizontal
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            ' Horizontal blend: transparent for the first 80%, a short step to black between 0.8
            ' and 0.82, then black to red over the last 18%.
            cs.iColor = New Color() {Color.Transparent, Color.Transparent, Color.Black, Color.Red}
            cs.iPoint = New Single() {0.0F, 0.8F, 0.82F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(1), 0, sn(20), 0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial Narrow", sn(10), FontStyle.Regular)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Rack highlight strip: no border, transparent solid fill and a top highlight line. Text is
    ''' anchored at the top with a sn(9) top margin.
    ''' </summary>
    Public Sub Set_RackHL(ByVal sender As List_Button)

        Dim cs As New DaltaraControlClass
        With sender
            .Shape = List_Button.eShape.Rectangle
            .Style = List_Button.eStyle.Task
            .HLStyle = List_Button.eHLStyle.List
            .Padding = New Padding(0)
            .Linepos = List_Button.Line_Pos.Top
            .LineWidth = sn(5)
            .HLineGap = sn(0)
            .VLineGap = sn(0)

            ' The control's own height is set here, to sn(5), the same as LineWidth.
            .Height = sn(5)
            .BorderShow = False
            .BorderWidth = 0
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.White}, New Single() {0.0F, 1.0F})

            .Corners.LowerLeft = sn(3)
            .Corners.LowerRight = sn(3)
            .Corners.UpperLeft = sn(3)
            .Corners.UpperRight = sn(3)
            .FillType = List_Button.eFillType.Solid

            .ColorFillSolid = Color.Transparent
            cs.iColor = New Color() {Color.DarkGray, _
                                   Color.Black, _
                                   Color.Red}
            cs.iPoint = New Single() {0.0F, 0.7F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 1.0F})
            .Text = ""
            .AuxText = ""
            .AuxSpacePercent = 0
            .TextAlign = ContentAlignment.TopCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(sn(0), sn(9), sn(0), sn(0))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial Narrow", sn(8), FontStyle.Regular)
            .ForeColor = Color.White
        End With
    End Sub


    ''' <summary>
    ''' Workflow button with a bottom highlight line, a CanSkip mark, and aux text in small grey
    ''' below the main text.
    ''' </summary>
    Public Sub Set_WFButton(ByVal sender As but_ListButton)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Task
            .HLStyle = but_ListButton.eHLStyle.HLList
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(sn(2), sn(2), sn(2), sn(2))
            ' The CanSkipLocation line below reads .CanSkipSize, so this assignment must come
            ' first.
            .CanSkipSize = sn(12)
            ' Places the CanSkip mark sn(14) in from the right edge and below the vertical middle.
            ' Example: Width 200, Height 60 and CanSkipSize 12 give X = 200 - sn(14) and Y =
            ' CInt(30 + 12) - sn(2) = 42 - sn(2). Both values use the size at call time, so
            ' resizing afterwards leaves the mark where it was.
            .CanSkipLocation = New Point(sender.Width - sn(14), CInt(sender.Height / 2 + .CanSkipSize) - sn(2))
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(5)

            .HL_Linepos = but_ListButton.Line_Pos.Bottom
            .HL_LineWidth = sn(3)
            .HL_VLineGap = sn(10)
            ' The horizontal gap is a tenth of the height at call time: Height 60 gives 6.
            ' Set_WFButton_X uses a fifth, which is 12 for the same height.
            .HL_HLineGap = sender.Height * 0.1
            ' The highlight line is fully transparent here, so it adds no colour until another
            ' colour is assigned.
            .HL_LineColor = Color.Transparent

            .FillType = but_ListButton.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.White, _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.FromArgb(20, 20, 20)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 1.0F})
            .AuxSpacePercent = 50
            .Text = ""
            .AuxText = ""
            .AuxTextAlign = ContentAlignment.TopCenter
            .AuxTextMargin = New Padding(sn(1), 0, sn(1), sn(1))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .AuxForeColor = Color.Gray
            .AuxFont = Font("Arial Narrow", sn(8), FontStyle.Regular)

            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(1), sn(5), sn(1), 0)
            .ForeColor = Color.White
            .Font = Font("Calibri", sn(12), FontStyle.Regular)

        End With
    End Sub
    ''' <summary>
    ''' List_Button workflow button with a bottom highlight line and no CanSkip mark or aux text
    ''' settings.
    ''' </summary>
    Public Sub Set_WFButton_X(ByVal sender As List_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = List_Button.eShape.Rectangle
            .Style = List_Button.eStyle.Task
            .HLStyle = List_Button.eHLStyle.HLList
            .Padding = New Padding(0, 0, 0, 0)
            .Margin = New Padding(sn(2), sn(2), sn(2), sn(2))
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(5)

            .Linepos = List_Button.Line_Pos.Bottom
            .LineWidth = sn(3)
            .VLineGap = sn(10)
            ' A fifth of the height at call time: Height 60 gives 12. Set_WFButton uses a tenth.
            .HLineGap = sender.Height * 0.2
            .HLColor = Color.Transparent
            .FillType = List_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.White, _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.FromArgb(20, 20, 20)}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, _
                                                  New Single() {0.0F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(1), sn(1), sn(1), sn(1))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = Font("Calibri", sn(12), FontStyle.Regular)
            .ForeColor = Color.White

        End With
    End Sub
    ''' <summary>
    ''' Rack placeholder: borderless solid black with square corners. Pressing it shows black, so
    ''' there is no visible change.
    ''' </summary>
    Public Sub Set_AsRack(ByVal sender As but_Button)
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Black, Color.Black}, New Single() {0.0F, 1.0F})
            .Corners.All = 0


            .FillType = but_Button.eFillType.Solid
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.Black


            .HLColorClickSolid = Color.Black
            .AuthTask = EnumPermission.eNone
        End With
    End Sub
    Public Sub Set_AsPanel(ByVal sender As but_Button, Optional ByVal BorderCol As Color = Nothing, _
                           Optional ByVal FillCol As Color = Nothing)
        ' Draws a panel in one colour. BorderCol defaults to RoyalBlue, and FillCol then defaults
        ' to BorderCol, so the two If lines must stay in this order. With neither argument given,
        ' both become RoyalBlue. With only BorderCol given, the fill matches the border.
        Dim cs As New DaltaraControlClass
        ' Nothing for a Color is Color.Empty, so passing Color.Empty explicitly counts as omitted.
        ' Color.Transparent or Color.Black is kept as given.
        If BorderCol = Nothing Then BorderCol = Color.RoyalBlue
        If FillCol = Nothing Then FillCol = BorderCol
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {BorderCol, BorderCol}, New Single() {0.0F, 1.0F})
            .Corners.LowerLeft = 5
            .Corners.LowerRight = sn(30)
            .Corners.UpperLeft = 5
            .Corners.UpperRight = sn(30)
            .FillType = but_Button.eFillType.Solid
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = FillCol
            ' All three stops are FillCol, so the blend has no visible gradient and matches the
            ' solid fill.
            .ColorFillBlend = New DaltaraControlClass(New Color() {FillCol, FillCol, FillCol}, _
                                                    New Single() {0.0F, 0.1708185F, 1.0F})
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.RoyalBlue, Color.RoyalBlue}, _
                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub


    ''' <summary>
    ''' Locked data panel with a Gray-to-Black border and small black text. The aux area takes 60%
    ''' of the space.
    ''' </summary>
    Public Sub Set_DataPanel_H(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Data Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------

        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Task
            .HLStyle = but_Button.eHLStyle.Scroll
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .Locked = True
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical

            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Gray, Color.Black}, _
                                                     New Single() {0.0F, 1.0F})
            .Corners.All = sn(3)
            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .Text = ""
            .TextShadowShow = False
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(0)
            .AuxSpacePercent = 60

            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .AuxFont = Font("Arial Bold", sn(8.0!), FontStyle.Regular)
            .Font = Font("Arial", sn(7.0!), FontStyle.Regular)
            .ForeColor = Color.Black
            .AuxForeColor = Color.Black
        End With
    End Sub
    ''' <summary>
    ''' Same layout as Set_DataPanel_H, with a LightGray border, larger fonts and light text.
    ''' </summary>
    Public Sub Set_DataPanel_V(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Data Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------

        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Task
            .HLStyle = but_Button.eHLStyle.Scroll
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .Locked = True
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.LightGray, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(3)
            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .Text = ""
            .TextShadowShow = False
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(0)
            .AuxSpacePercent = 60
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .AuxFont = Font("Arial Bold", sn(10.0!), FontStyle.Regular)
            .Font = Font("Arial", sn(8.0!), FontStyle.Regular)
            .ForeColor = Color.LightGray
            .AuxForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' Plain panel with a white-to-LightGray border, transparent fill and Scroll highlight. Text is
    ''' not cleared here.
    ''' </summary>
    Public Sub Set_SimplePanel(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Data Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.Scroll
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)

            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, _
                                                            Color.RoyalBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

   
    ''' <summary>
    ''' but_ListButton form of Set_SimplePanel, with HLStyle Normal.
    ''' </summary>
    Public Sub Set_SimpleListPanel(ByVal sender As but_ListButton)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Data Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_ListButton.eShape.Rectangle
            .Style = but_ListButton.eStyle.Panel
            .HLStyle = but_ListButton.eHLStyle.Normal

            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)

            .FillType = but_ListButton.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, _
                                                            Color.RoyalBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' List_Button form of Set_SimplePanel, with HLStyle Normal.
    ''' </summary>
    Public Sub Set_SimpleListPanelforList_Button(ByVal sender As List_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Data Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = List_Button.eShape.Rectangle
            .Style = List_Button.eStyle.Panel
            .HLStyle = List_Button.eHLStyle.Normal

            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)

            .FillType = List_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, _
                                                            Color.RoyalBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Same as Set_SimplePanel for an RC_Simple_Button, but with the border hidden.
    ''' </summary>
    Public Sub Set_Holder(ByVal sender As RC_Simple_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = RC_Simple_Button.eShape.Rectangle
            .Style = RC_Simple_Button.eStyle.Panel
            .HLStyle = RC_Simple_Button.eHLStyle.Normal

            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)

            .FillType = RC_Simple_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, _
                                                            Color.RoyalBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' Drag panel with no border, square corners, a transparent fill and cleared text.
    ''' </summary>
    Public Sub Set_Panel(ByVal sender As pnl_DragPanel)
        Dim cs As New DaltaraControlClass
        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)

            .BorderShow = False
            .Corners.All = sn(0)

            .ColorFillSolid = Color.Transparent
            .Text = ""
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Leaves a but_Button with no visible border and no fill, so only its text and the click
    ''' highlight show. The overloads for RC_Simple_Button, List_Button and pnl_DragPanel do the
    ''' same for those types and differ mainly in HLStyle. The pnl_SimplePanel overload touches only
    ''' the border and fill.
    ''' </summary>
    Public Sub Set_Transparent(ByRef sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Data Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender

            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.Scroll
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0

            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical


            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Transparent, Color.Transparent}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)

            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, _
                                                            Color.RoyalBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextShadowShow = False
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub
    Public Sub Set_Transparent(ByRef sender As RC_Simple_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Data Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender

            .Shape = RC_Simple_Button.eShape.Rectangle
            .Style = RC_Simple_Button.eStyle.Panel
            .HLStyle = RC_Simple_Button.eHLStyle.Normal

            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0

            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Transparent, Color.Transparent}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)

            .FillType = RC_Simple_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, _
                                                            Color.RoyalBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextShadowShow = False
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Changes only the border and the fill; shape, text and font are left as they were.
    ''' </summary>
    Public Sub Set_Transparent(ByRef sender As pnl_SimplePanel)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Data Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender
        
            .BorderShow = False
            .BorderWidth = 0

            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Transparent, Color.Transparent}, New Single() {0.0F, 1.0F})
           
            .ColorFillSolid = Color.Transparent
           
        End With
    End Sub


    Public Sub Set_Transparent(ByRef sender As List_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Data Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = List_Button.eShape.Rectangle
            .Style = List_Button.eStyle.Panel
            .HLStyle = List_Button.eHLStyle.List

            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .BorderWidth = 0

            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical


            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Transparent, Color.Transparent}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)

            .FillType = List_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, _
                                                            Color.RoyalBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextShadowShow = False
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub


    ''' <summary>
    ''' pnl_DragPanel overload: it clears the border colour as well as hiding the border.
    ''' </summary>
    Public Sub Set_Transparent(ByVal sender As pnl_DragPanel)
        Dim cs As New DaltaraControlClass
        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)

            .BorderShow = False

            .BorderWidth = 0
            .BorderColorSolid = Color.Transparent

            .Corners.All = sn(1)
            .ColorFillSolid = Color.Transparent
            .Text = ""
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' Locked blank panel. It is identical to Set_DragBox except that HLStyle is None rather than
    ''' Drag.
    ''' </summary>
    Public Sub Set_BlankPanel(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Menu Group
        '   - Blank Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------

        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.None
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .Locked = True

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)
            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(8.0!), FontStyle.Regular)
            .ForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' Locked panel with no border and square corners; pagemenu_pos is not read.
    ''' </summary>
    Public Sub Set_PageMenuPanel(ByVal sender As pnl_SimplePanel, ByVal pagemenu_pos As String)
        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .Locked = True
            .BorderShow = False
            .BorderWidth = 1
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Orange, Color.Orange}, New Single() {0.0F, 1.0F})
            .Corners.All = 0

            .AuthTask = EnumPermission.eNone
           
        End With
    End Sub
    ''' <summary>
    ''' Locked drag box. It is identical to Set_BlankPanel except that HLStyle is Drag.
    ''' </summary>
    Public Sub Set_DragBox(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Menu Group
        '   - Blank Panel
        '       - oct 4 2012
        ' -------------------------------------------------------------------------

        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.Drag
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .Locked = True

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)
            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(8.0!), FontStyle.Regular)
            .ForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' Panel with a RoyalBlue border, a flat RoyalBlue fill and sn(10) corners. The blend has the
    ''' same colour at every stop.
    ''' </summary>
    Public Sub Set_ListPanel(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - List Group
        '   - List Panel
        '       - oct 8 2012
        ' -------------------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.RoyalBlue, Color.RoyalBlue}, New Single() {0.0F, 1.0F})
            .Corners.LowerLeft = sn(10)
            .Corners.LowerRight = sn(10)
            .Corners.UpperLeft = sn(10)
            .Corners.UpperRight = sn(10)
            .FillType = but_Button.eFillType.Solid
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.RoyalBlue
            .ColorFillBlend = New DaltaraControlClass(New Color() {Color.RoyalBlue, Color.RoyalBlue, Color.RoyalBlue}, _
                                          New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.RoyalBlue, Color.RoyalBlue}, _
                                                 New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise

        End With
    End Sub

    ''' <summary>
    ''' Black info panel with sn(7) corners and text anchored at the top left.
    ''' </summary>
    Public Sub Set_ToolInfoPanel(ByVal sender As but_Button)
        Dim cs As New DaltaraControlClass
        With sender

            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.Scroll
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.FromArgb(20, 20, 20), Color.Black}, _
                                                     New Single() {0.0F, 1.0F})
            .Corners.LowerLeft = sn(7)
            .Corners.LowerRight = sn(7)
            .Corners.UpperLeft = sn(7)
            .Corners.UpperRight = sn(7)
            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Black
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.RoyalBlue, Color.RoyalBlue}, _
                                                 New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .Text = ""
            .TextAlign = ContentAlignment.TopLeft
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    ''' <summary>
    ''' Main pane panel: no border, sn(3) corners, List highlight style and a RoyalBlue solid
    ''' highlight.
    ''' </summary>
    Public Sub Set_TaskPanel(ByVal sender As but_Button)
        ' ----------------------------------------------------------------
        ' Button Group
        ' - Main Pane Group
        ' - Main Pane Panel
        '  - Oct 12 2012
        ' ----------------------------------------------------------------
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .BorderShow = False
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .Corners.All = sn(3)
            .FillType = but_Button.eFillType.Solid
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.Transparent
            ' Symmetric blend: DimGray at both ends and black from 0.15 to 0.85, so the middle 70%
            ' is flat black. The fill type is Solid with a transparent fill, and no border blend
            ' is set here.
            .ColorFillBlend = New DaltaraControlClass(New Color() {Color.DimGray, Color.Black, Color.Black, Color.DimGray}, _
                                        New Single() {0.0F, 0.15F, 0.85F, 1.0F})
            .HLColorClickSolid = Color.RoyalBlue
            .Text = ""
        End With
    End Sub

    ''' <summary>
    ''' Header panel: no border, sn(20) corners, grey path blend and chartreuse text, with no
    ''' highlight on touch since HLStyle is None.
    ''' </summary>
    Public Sub Set_HeaderPanel(ByVal sender As but_Button)
        ' -------------------------------------------------------------------------
        ' Button Group
        '   - Main Page Group
        '   - Header Styles
        '       - Left Panel
        '         - Aug 3 2012
        '       - Left label
        '         - Aug 3 2012
        ' -------------------------------------------------------------------------

        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Panel
            .HLStyle = but_Button.eHLStyle.None
            .Padding = New Padding(0)
            .BorderShow = False
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Horizontal
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Gray, Color.DarkGray, Color.Gray}, _
                                                    New Single() {0.0F, 0.1708185F, 1.0F})
            .Corners.All = sn(20)
            .FillType = but_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(45, 45, 45)
         
            ' Fades from Gray to black by 0.4 and stays black to the end.
            .ColorFillBlend = New DaltaraControlClass(New Color() {Color.Gray, Color.Black, Color.Black}, _
                                    New Single() {0.0F, 0.4F, 1.0F})

            .FocalPoints.CenterPointX = 0.5
            .FocalPoints.CenterPointY = 0.5
            .FocalPoints.FocusPointX = 0.97
            .FocalPoints.FocusPointY = 0.3

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.RoyalBlue, Color.RoyalBlue}, New Single() {0.0F, 0.1708185F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(12.0!), FontStyle.Regular)
            .AuxTextAlign = ContentAlignment.MiddleLeft
            .TextAlign = ContentAlignment.MiddleCenter
            .ForeColor = Color.Chartreuse

        End With
    End Sub

    ''' <summary>
    ''' Help button with the same fill and blend as Set_HeaderPanel. It has sn(10) corners, bold
    ''' goldenrod text and a Normal highlight.
    ''' </summary>
    Public Sub Set_HelpButton(ByVal sender As Help_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = Help_Button.eShape.Rectangle
            .Style = Help_Button.eStyle.Panel
            .HLStyle = Help_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .BorderShow = False
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Horizontal
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Gray, Color.DarkGray, Color.Gray}, _
                                                    New Single() {0.0F, 0.1708185F, 1.0F})
            .Corners.All = sn(10)
            .FillType = Help_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(45, 45, 45)

            .ColorFillBlend = New DaltaraControlClass(New Color() {Color.Gray, Color.Black, Color.Black}, _
                                    New Single() {0.0F, 0.4F, 1.0F})

            .FocalPoints.CenterPointX = 0.5
            .FocalPoints.CenterPointY = 0.5
            .FocalPoints.FocusPointX = 0.97
            .FocalPoints.FocusPointY = 0.3

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.RoyalBlue, Color.RoyalBlue}, New Single() {0.0F, 0.1708185F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextImageRelation = TextImageRelation.Overlay
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(12.0!), FontStyle.Bold)
            .ForeColor = Color.Goldenrod

        End With
    End Sub

    ''' <summary>
    ''' Pill-shaped tube button with a black border, solid black fill and sn(14) white text.
    ''' </summary>
    Public Sub Set_TubeButton(ByVal sender As but_TubeButton)
        Dim cs As New DaltaraControlClass
        With sender
            .Style = but_TubeButton.eStyle.Button
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BackColor = Color.Transparent
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.Black, _
                                                     Color.Black}, New Single() {0.0F, 1.0F})
            ' The corner radius is half the height, so both ends are fully rounded. The division
            ' gives a Double that is rounded to Integer on assignment, to even on .5: Height 25
            ' gives 12 and Height 27 gives 14. The radius is fixed at this call, so if the height
            ' changes later the corners do not follow.
            Dim crad As Integer = sender.Height / 2
            .Corners.LowerLeft = crad
            .Corners.LowerRight = crad
            .Corners.UpperLeft = crad
            .Corners.UpperRight = crad

            .FillType = but_TubeButton.eFillType.Solid
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.Black
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, Color.DarkTurquoise, Color.RoyalBlue}, _
                                    New Single() {0.0F, 0.5F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .Text = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            ' This is the only preset here that uses AntiAliasGridFit; all the others use
            ' ClearTypeGridFit.
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            .Font = Font("Calibri", sn(14), FontStyle.Regular)
            .ForeColor = Color.White
        End With
    End Sub
    ''' <summary>
    ''' Same as Set_Holder except for Style Task, a visible border and cleared texts.
    ''' </summary>
    Public Sub Set_SimpleRunPanel(ByVal sender As RC_Simple_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = RC_Simple_Button.eShape.Rectangle
            .Style = RC_Simple_Button.eStyle.Task
            .HLStyle = RC_Simple_Button.eHLStyle.Normal
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.LightGray}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(1)

            .FillType = RC_Simple_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent

            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkTurquoise, _
                                                            Color.RoyalBlue, _
                                                            Color.RoyalBlue}, _
                                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .HLColorClickSolid = Color.DarkTurquoise
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.White
        End With
    End Sub

    '=========================================================================================
    ' Configures RC button according to fill color parameters.
    ' =========================================================================================
    Public Sub Set_RunPanel(ByVal sender As RC_Simple_Button, _
                            ByVal HLiteColor As Color, _
                            Optional ByVal ColorPos As Declarations.ColorPosition = Declarations.ColorPosition.none, _
                            Optional ByVal HLiteColor2 As Color = Nothing, _
                            Optional ByVal HLiteColor3 As Color = Nothing, _
                            Optional ByVal HLiteColor4 As Color = Nothing)

        ' Styles a run-screen panel from one highlight colour and a position. ColorPos none gives
        ' a plain black panel and all gives a flat HLiteColor panel. Every other value builds a
        ' five-stop linear blend: HLiteColor, then HLiteColor2, 3 and 4, then black. The first
        ' four stops sit close together at one end, so the colours form a narrow band there and
        ' the rest of the span runs from HLiteColor4 to black.
        Dim cs As New DaltaraControlClass
        On Error Resume Next

        ' Nothing for a Color parameter is Color.Empty. An omitted colour, or one passed as
        ' Color.Empty, becomes black here. Color.Transparent is a named colour, not Empty, so it
        ' is kept. With all three left out, the band after HLiteColor is plain black.
        If HLiteColor2 = Nothing Then HLiteColor2 = Color.Black
        If HLiteColor3 = Nothing Then HLiteColor3 = Color.Black
        If HLiteColor4 = Nothing Then HLiteColor4 = Color.Black
        ' These three stops must stay in rising order and above 0.05, because the top, bottom,
        ' left and right cases shift each of them by 0.05. With the values here, the corner cases
        ' get stops 0, 0.1, 0.12, 0.13, 1 and the top and left cases get 0, 0.05, 0.07, 0.08, 1. A
        ' MidPos2 of 0.05 or less would put a stop at or below the first stop at 0.
        Dim MidPos2 As Single = 0.1
        Dim MidPos3 As Single = 0.12
        Dim MidPos4 As Single = 0.13
        With sender
            .Shape = RC_Simple_Button.eShape.Rectangle
            .Style = RC_Simple_Button.eStyle.Panel
            .HLStyle = RC_Simple_Button.eHLStyle.Normal
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderShadeType = Drawing2D.LinearGradientMode.Horizontal
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, _
                                                  New Single() {0.0F, 1.0F})
            .Corners.All = sn(5)

            ' These two lines are the defaults for the gradient cases. none and all overwrite both
            ' with a solid fill; every other branch keeps GradientLinear and sets ColorFillSolid
            ' to HLiteColor again.
            .ColorFillSolid = HLiteColor
            .FillType = RC_Simple_Button.eFillType.GradientLinear

            ' none ignores HLiteColor entirely and always shows solid black.
            If ColorPos = Declarations.ColorPosition.none Then
                .FillType = RC_Simple_Button.eFillType.Solid
                .ColorFillSolid = Color.Black
            ElseIf ColorPos = Declarations.ColorPosition.all Then
                .FillType = RC_Simple_Button.eFillType.Solid
                .ColorFillSolid = HLiteColor
            ElseIf ColorPos = Declarations.ColorPosition.TopRight Then
                ' TopRight and BottomLeft share BackwardDiagonal, and TopLeft and BottomRight
                ' share ForwardDiagonal. Within each pair the colour order and the stops are
                ' reversed, so the HLiteColor end lands at the opposite end of the same diagonal.
                .FillTypeLinear = Drawing2D.LinearGradientMode.BackwardDiagonal
                .ColorFillBlend = New DaltaraControlClass(New Color() {HLiteColor, HLiteColor2, _
                                                                HLiteColor3, HLiteColor4, _
                                                                Color.Black}, _
                                                                New Single() {0.0F, MidPos2, _
                                                                MidPos3, MidPos4, 1.0F})
                .ColorFillSolid = HLiteColor
            ElseIf ColorPos = Declarations.ColorPosition.BottomRight Then
                .FillTypeLinear = Drawing2D.LinearGradientMode.ForwardDiagonal

                ' Mirrored stops are 1 minus the forward ones, taken in reverse order: 0, 1 - 0.13
                ' = 0.87, 0.88, 0.9, 1. The coloured band is as wide as in the TopRight case but
                ' sits at the far end.
                .ColorFillBlend = New DaltaraControlClass(New Color() {Color.Black, HLiteColor4, _
                                                                HLiteColor3, HLiteColor2, _
                                                                 HLiteColor}, _
                                                                 New Single() {0.0F, 1 - MidPos4, _
                                                                 1 - MidPos3, 1 - MidPos2, 1.0F})
                .ColorFillSolid = HLiteColor
            ElseIf ColorPos = Declarations.ColorPosition.BottomLeft Then
                .FillTypeLinear = Drawing2D.LinearGradientMode.BackwardDiagonal

                .ColorFillBlend = New DaltaraControlClass(New Color() {Color.Black, HLiteColor4, _
                                                                HLiteColor3, HLiteColor2, _
                                                                 HLiteColor}, _
                                                                 New Single() {0.0F, 1 - MidPos4, _
                                                                 1 - MidPos3, 1 - MidPos2, 1.0F})
                .ColorFillSolid = HLiteColor
            ElseIf ColorPos = Declarations.ColorPosition.TopLeft Then
                .FillTypeLinear = Drawing2D.LinearGradientMode.ForwardDiagonal
                .ColorFillBlend = New DaltaraControlClass(New Color() {HLiteColor, HLiteColor2, _
                                                                HLiteColor3, HLiteColor4, _
                                                                Color.Black}, _
                                                                New Single() {0.0F, MidPos2, _
                                                                MidPos3, MidPos4, 1.0F})
                .ColorFillSolid = HLiteColor
            ElseIf ColorPos = Declarations.ColorPosition.top Then
                .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
                ' The edge cases move each middle stop 0.05 toward the coloured end compared with
                ' the corner cases: 0, 0.05, 0.07, 0.08, 1. The band is therefore narrower along
                ' an edge than across a diagonal.
                .ColorFillBlend = New DaltaraControlClass(New Color() {HLiteColor, HLiteColor2, _
                                                                HLiteColor3, HLiteColor4, _
                                                                Color.Black}, _
                                                                New Single() {0.0F, MidPos2 - 0.05, _
                                                                MidPos3 - 0.05, MidPos4 - 0.05, 1.0F})
                .ColorFillSolid = HLiteColor
            ElseIf ColorPos = Declarations.ColorPosition.bottom Then
                .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
                ' Mirror of the top case with the same shift: 0, 1 - 0.13 + 0.05 = 0.92, 0.93,
                ' 0.95, 1.
                .ColorFillBlend = New DaltaraControlClass(New Color() {Color.Black, HLiteColor4, _
                                                                HLiteColor3, HLiteColor2, _
                                                                 HLiteColor}, _
                                                                 New Single() {0.0F, 1 - MidPos4 + 0.05, _
                                                                 1 - MidPos3 + 0.05, 1 - MidPos2 + 0.05, 1.0F})
                .ColorFillSolid = HLiteColor
            ElseIf ColorPos = Declarations.ColorPosition.left Then
                ' left and right reuse the top and bottom stops; only the gradient direction
                ' changes to Horizontal.
                .FillTypeLinear = Drawing2D.LinearGradientMode.Horizontal
                .ColorFillBlend = New DaltaraControlClass(New Color() {HLiteColor, HLiteColor2, _
                                                                HLiteColor3, HLiteColor4, _
                                                                Color.Black}, _
                                                                New Single() {0.0F, MidPos2 - 0.05, _
                                                                MidPos3 - 0.05, MidPos4 - 0.05, 1.0F})
                .ColorFillSolid = HLiteColor
            ElseIf ColorPos = Declarations.ColorPosition.right Then
                .FillTypeLinear = Drawing2D.LinearGradientMode.Horizontal
                .ColorFillBlend = New DaltaraControlClass(New Color() {Color.Black, HLiteColor4, _
                                                                HLiteColor3, HLiteColor2, _
                                                                 HLiteColor}, _
                                                                  New Single() {0.0F, 1 - MidPos4 + 0.05, _
                                                                 1 - MidPos3 + 0.05, 1 - MidPos2 + 0.05, 1.0F})
                .ColorFillSolid = HLiteColor
            End If

        End With
    End Sub

    ' =======================================================================================================
    ' plain buttons are used to display task details on runscreen next to runpanels.
    ' ======================================================================================================
  
    Public Sub Set_RunPanelDetails(ByVal sender As RC_Simple_Button)
        ' Run-screen detail panel with two texts. A small sn(8) label sits at the bottom left and
        ' a large sn(34) aux text at the top left, with AuxSpacePercent 57. The border is off.
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = RC_Simple_Button.eShape.Rectangle
            .Style = RC_Simple_Button.eStyle.DualFormat2
            .HLStyle = RC_Simple_Button.eHLStyle.Normal
            .Padding = New Padding(sn(0), sn(0), sn(0), sn(0))
            ' Top and bottom margins are half of SystemSettings.TaskSpacing, rounded to Integer
            ' with .5 going to even: 10 gives 5 and 7 gives 4. The left and right margins go
            ' through sn.
            .Margin = New Padding(sn(2), (SystemSettings.TaskSpacing / 2), sn(5), (SystemSettings.TaskSpacing / 2))

            .BorderShow = False
            .BorderWidth = sn(0)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {Color.White, Color.Gray}, New Single() {0.0F, 1.0F})
            .Corners.LowerLeft = sn(5)
            .Corners.LowerRight = sn(5)
            .Corners.UpperLeft = sn(5)
            .Corners.UpperRight = sn(5)
            .FillType = RC_Simple_Button.eFillType.GradientPath
            .FillTypeLinear = Drawing2D.LinearGradientMode.Vertical
            .ColorFillSolid = Color.FromArgb(0, 3, 36)
            cs.iColor = New Color() {Color.Gray, _
                                   Color.FromArgb(105, 105, 105), _
                                   Color.Black}
            cs.iPoint = New Single() {0.0F, 0.1708185F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.DarkBlue, Color.Blue, Color.RoyalBlue}, _
                                             New Single() {0.0F, 0.1708185F, 1.0F})
            .DisabledTextCol = Color.FromArgb(100, 100, 100)
            .AuxSpacePercent = 57

            .TextAlign = ContentAlignment.BottomLeft
            .AuxTextAlign = ContentAlignment.TopLeft
            .TextMargin = New Padding(7, 0, 0, 10)
            .AuxTextMargin = New Padding(0)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial Narrow", sn(8.0!), FontStyle.Bold)
            .AuxFont = Font("Arial Narrow", sn(34.0!), FontStyle.Bold)
            .ForeColor = Color.White
            .AuxForeColor = Color.White

            .Name = sender.Name
            .TabIndex = 0
        End With

    End Sub


    ''' <summary>
    ''' Installed rack panel: no border, square corners, a transparent fill over a Gray BackColor.
    ''' </summary>
    Public Sub Set_InstalledRack(ByVal sender As pnl_SimplePanel)
        Dim cs As New DaltaraControlClass
        With sender
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = False
            .Corners.All = 0
            .ColorFillSolid = Color.Transparent
            .BackColor = Color.Gray
            .Text = ""
            .Name = sender.Name
        End With
    End Sub
    ''' <summary>
    ''' Outline-only list button. The border is GrColor, and the fill and solid press colour are
    ''' both Transparent, so the border is the only colour drawn from these settings.
    ''' </summary>
    Public Sub Set_SimpleListButton(ByVal sender As List_Button, ByVal GrColor As Color)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = List_Button.eShape.Rectangle
            .Style = List_Button.eStyle.Button
            .HLStyle = List_Button.eHLStyle.List
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {GrColor, GrColor}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(3)
            .FillType = List_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            ' The solid press colour is Transparent, so a solid highlight adds no colour on press.
            .HLColorClickSolid = Color.Transparent
            .Text = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(0))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Calibri", sn(10), FontStyle.Regular)
        End With
    End Sub
    ''' <summary>
    ''' but_Button form of Set_SimpleListButton with the same GrColor outline and transparent fill.
    ''' </summary>
    Public Sub Set_SimpleButton(ByVal sender As but_Button, ByVal GrColor As Color)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_Button.eShape.Rectangle
            .Style = but_Button.eStyle.Button
            .HLStyle = but_Button.eHLStyle.List
            .Padding = New Padding(0)
            .Margin = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderShadeType = Drawing2D.LinearGradientMode.Vertical
            .BorderFillBlend = New DaltaraControlClass(New Color() {GrColor, GrColor}, New Single() {0.0F, 1.0F})
            .Corners.All = sn(3)
            .FillType = but_Button.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .HLColorClickSolid = Color.Transparent
            .Text = ""
            .TextShadowShow = False
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(sn(0))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Calibri", sn(10), FontStyle.Regular)
        End With
    End Sub
#End Region

#Region "KB"


    ''' <summary>
    ''' Lock key for but_KB_Button. CanLockButton is set True only here among the keyboard presets.
    ''' Firebrick text sets it apart from the black-text standard keys.
    ''' </summary>
    Public Sub Set_KBLockFunctionButton_KB(ByVal sender As daltara.but_KB_Button)
        Dim cs As New DaltaraControlClass
        With sender

            .Shape = but_KB_Button.eShape.Rectangle
            .Style = but_KB_Button.eStyle.Button
            .HLStyle = but_KB_Button.eHLStyle.KeyBoard
            .Padding = New Padding(0)
            .CanLockButton = True
            .BorderShow = True
            .BorderWidth = sn(2)
            ' The KB button takes a single BorderColor instead of a two-colour border blend.
            .BorderColor = Color.FromArgb(20, 20, 20)
            .Corners.All = sn(5)
            .FillType = but_KB_Button.eFillType.GradientPath
            .ColorFillSolid = Color.Gray
            cs.iColor = New Color() {Color.White, _
                                     Color.LightGray, _
                                     Color.Transparent}
            cs.iPoint = New Single() {0.0F, 0.05F, 1.0F}
            .ColorFillBlend = cs

            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            ' Alpha 150 of 255 makes each press colour about 59% opaque.
            .HLColorClick = New DaltaraControlClass(New Color() {Color.FromArgb(150, Color.Black), _
                                                               Color.FromArgb(150, Color.DarkBlue), _
                                                               Color.FromArgb(150, Color.RoyalBlue)}, _
                                                               New Single() {0.0F, 0.5F, 1.0F})
            .DisabledTextCol = Color.FromArgb(130, 130, 130)

            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.Firebrick
          
        End With
    End Sub
    ''' <summary>
    ''' Standard key for but_KB_Button. Its blend ends in DarkGray rather than Transparent, and
    ''' ColorFillSolid is DarkGray to match.
    ''' </summary>
    Public Sub Set_KBStandardButton_KB(ByVal sender As daltara.but_KB_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_KB_Button.eShape.Rectangle
            .Style = but_KB_Button.eStyle.Button
            .HLStyle = but_KB_Button.eHLStyle.KeyBoard
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderColor = Color.FromArgb(20, 20, 20)
            .Corners.All = sn(5)
            .FillType = but_KB_Button.eFillType.GradientPath
            .ColorFillSolid = Color.DarkGray
            cs.iColor = New Color() {Color.White, _
                                     Color.LightGray, _
                                     Color.DarkGray}
            cs.iPoint = New Single() {0.0F, 0.05F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.FromArgb(150, Color.Black), _
                                                               Color.FromArgb(150, Color.DarkBlue), _
                                                               Color.FromArgb(150, Color.RoyalBlue)}, _
                                                               New Single() {0.0F, 0.5F, 1.0F})

            .DisabledTextCol = Color.FromArgb(130, 130, 130)

           
            .Text = ""
            .AuxText = ""
            ' The key label sits in the lower right corner, sn(3) in from the right and bottom
            ' edges.
            .TextAlign = ContentAlignment.BottomRight
            .TextMargin = New Padding(0, 0, sn(3), sn(3))
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.Black
        End With
    End Sub


    ''' <summary>
    ''' Function key for but_KB_Button. It matches the lock key apart from CanLockButton, and adds a
    ''' flat grey border for the disabled state.
    ''' </summary>
    Public Sub Set_KBStdFunctionButton_KB(ByVal sender As daltara.but_KB_Button)
        Dim cs As New DaltaraControlClass
        With sender
            .Shape = but_KB_Button.eShape.Rectangle
            .Style = but_KB_Button.eStyle.Button

            .HLStyle = but_KB_Button.eHLStyle.KeyBoard
            .Padding = New Padding(0)
            .BorderShow = True
            .BorderWidth = sn(2)
            .BorderColor = Color.FromArgb(20, 20, 20)
            .Corners.All = sn(5)
            .FillType = but_KB_Button.eFillType.GradientPath
            .ColorFillSolid = Color.Gray
            cs.iColor = New Color() {Color.White, _
                                     Color.LightGray, _
                                     Color.Transparent}
            cs.iPoint = New Single() {0.0F, 0.05F, 1.0F}
            .ColorFillBlend = cs
            ' Set up the focal point to be in the top right
            .FocalPoints.CenterPointX = 1
            .FocalPoints.CenterPointY = 1
            .FocalPoints.FocusPointX = 0.972973F
            .FocalPoints.FocusPointY = 0.7096774F
            .HLColorClick = New DaltaraControlClass(New Color() {Color.FromArgb(150, Color.Black), _
                                                               Color.FromArgb(150, Color.DarkBlue), _
                                                               Color.FromArgb(150, Color.RoyalBlue)}, _
                                                               New Single() {0.0F, 0.5F, 1.0F})
            .DisabledTextCol = Color.FromArgb(130, 130, 130)
            ' The disabled border is (100,100,100) at every stop, so it shows as a flat grey with
            ' no gradient.
            .DisBorderFillBlend = New DaltaraControlClass(New Color() {Color.FromArgb(100, 100, 100), Color.FromArgb(100, 100, 100), _
                                                                  Color.FromArgb(100, 100, 100)}, _
                                                     New Single() {0.0F, 0.6F, 1.0F})
            .Text = ""
            .AuxText = ""
            .TextAlign = ContentAlignment.MiddleCenter
            .TextMargin = New Padding(2)
            .TextSmoothingMode = Drawing.Text.TextRenderingHint.ClearTypeGridFit

            .Font = Font("Arial", sn(10.0!), FontStyle.Bold)
            .ForeColor = Color.Firebrick
           
        End With
    End Sub
#End Region

End Module
