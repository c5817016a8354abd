Imports System.Drawing
Imports System.Windows.Forms
Imports daltaRa.SysTools
Imports daltaRa.Common
Imports daltaRa.DBClass
Imports daltaRa.MsgClass

Module Page_Menus_New
    Public sbheight As Integer = sn(DotsPer_CM_Y)

    Private Structure ButInfo
        Dim Name As String
        Dim Tag As String
        Dim Text As String
        Dim Visible As Boolean
        Dim Enabled As Boolean
        Dim Dir As String
    End Structure
    Public Sub DrawMenu_New(ByRef sender As Interfaces_VB.iFormDisplay_New, ByRef buts() As but_SimpleButton, ByRef pnl As pnl_SimplePanel, ByVal MyArray() As String)
        Dim mA() As String
        Dim iWidOrg As Integer = 0
        Dim iMinWidth As Integer = 6
        ' The panel is ByRef, so a panel created here is handed back to the caller for reuse on
        ' later draws.
        If pnl Is Nothing Then
            pnl = New pnl_SimplePanel
        End If
        With pnl
            .Parent = sender
            Set_MenuPanel(pnl)
            .Top = Skin.Background.FramePos_top + sn(10)
            .Left = Skin.Background.FramePos_left + sn(10)
            .Width = Skin.Background.FrameSize_Width - sn(20)
            .Height = sbheight
            .BringToFront()
        End With
        ' This records the bottom edge of the menu so page content can be placed below it.
        PageTop_New = pnl.Top + pnl.Height
        iMinWidth = 6


        Dim totButs As Integer = 0
        For i As Integer = 0 To MyArray.Count - 1
            If Not IsNothing(MyArray(i)) Then
                If Not MyArray(i).StartsWith("#") Then
                    totButs = i + 1
                End If
            End If
        Next
        If totButs > iMinWidth Then iMinWidth = totButs


        ' Each button gets an equal share of the width, with room for at least six buttons, and
        ' the division remainder is left unused. For example, a 600 px panel with four entries
        ' gives 100 px buttons and two empty slots, while nine entries give 66 px buttons.
        iWidOrg = pnl.Width \ iMinWidth
        Dim blnVisible As Boolean = True
        Dim ButPage_called As String = String.Empty
        Dim ButPageDisplay As String = String.Empty
        Dim ButImage As String = String.Empty
        Dim HelpIndex As String = String.Empty
        Dim Auth As EnumPermission = EnumPermission.NotSet
        For i As Integer = 0 To MyArray.Count - 1
            If Not IsNothing(MyArray(i)) Then
                ' The buts array must be at least as long as MyArray. Its slots are kept between
                ' calls so a redraw reuses the same buttons.
                If IsNothing(buts(i)) Then
                    buts(i) = New but_SimpleButton
                    buts(i).Parent = pnl
                Else
                    ' A reused button still has the handler from the previous draw, so it is
                    ' removed here and re-added below to avoid firing the click twice.
                    RemoveHandler buts(i).ButMouseUp, AddressOf sender.PageMenu_Click_New
                End If
                mA = Strings.Split(MyArray(i), ",")

                If mA(0).Trim.StartsWith("#") Then
                    buts(i).Visible = False
                    Continue For
                End If
                ' The first field must convert to Boolean ("True", "False" or a number), or CBool
                ' throws. An entry with fewer than five fields throws on the index reads below.
                blnVisible = CBool(mA(0).Trim)
                ButPage_called = mA(1)
                ButPageDisplay = mA(2)
                ' The first field is the caption and the second the Tag the page's click handler
                ' tests; an empty Tag falls back to the caption.
                If ButPageDisplay = String.Empty Then
                    ButPageDisplay = ButPage_called
                End If
                ButImage = mA(3)
                Auth = CInt(mA(4).Trim)
                ' The help topic is optional as a sixth field. A shorter entry clears it rather
                ' than keeping the previous entry's value.
                If mA.Count = 6 Then
                    HelpIndex = mA(5)
                Else
                    HelpIndex = ""
                End If

                With buts(i)
                    ' The position comes from the array index, so an empty or "#" entry leaves its
                    ' slot blank instead of closing the gap.
                    .Left = i * iWidOrg
                    .Width = iWidOrg
                    .Top = 1
                    ' This leaves one pixel above and below each button inside the panel.
                    .Height = pnl.Height - (.Top * 2)

                    Set_PageMenuButton_New(buts(i), ButImage)
                    .Text = ButPage_called
                    .Tag = ButPageDisplay
                    .Enabled = blnVisible
                    .AuthTask = Auth
                    .AuthDisabled = True
                    .HelpIndex = HelpIndex
                    .AuthShowWarn = False
                    If HelpIndex = String.Empty Then .HelpIndex = .Text
                    .BringToFront()
                    .Visible = True
                    .Invalidate()
                    .Parent = pnl
                    .DisBorderFillBlend = New DaltaraControlClass(New Color() {Skin.DisabledColor, Skin.DisabledColor}, New Single() {0.0F, 1.0F})
                    .DisabledTextCol = Skin.DisabledColor

                    .HL_Linepos = but_SimpleButton.Line_Pos.Bottom
                    .HL_VLineGap = .Corners.All * 0.64
                    .HL_HLineGap = sn(2)
                    .HL_LineColor = Color.Transparent
                    .HL_LineWidth = sn(4)

                    AddHandler buts(i).ButMouseUp, AddressOf sender.PageMenu_Click_New
                    pnl.Controls.Add(buts(i))
                    .BringToFront()
                End With
            End If
        Next
    End Sub
    ''' <summary>
    ''' This overload for round buttons wires no click handler and reads no help topic field.
    ''' </summary>
    Public Sub DrawMenu_New(ByRef sender As Interfaces_VB.iFormDisplay_New, ByRef buts() As but_IndentedRound, ByRef pnl As pnl_SimplePanel, ByVal MyArray() As String)
        Dim mA() As String
        Dim iWidOrg As Integer = 0
        Dim iMinWidth As Integer = 6
        If pnl Is Nothing Then
            pnl = New pnl_SimplePanel
        End If
        With pnl
            .Parent = sender
            Set_MenuPanel(pnl)
            .Top = Skin.Background.FramePos_top + sn(10)
            .Left = Skin.Background.FramePos_left + sn(10)
            .Width = Skin.Background.FrameSize_Width - sn(20)
            .Height = sbheight
            .BringToFront()
        End With
        PageTop_New = pnl.Top + pnl.Height
        iMinWidth = 6


        Dim totButs As Integer = 0
        For i As Integer = 0 To MyArray.Count - 1
            If Not IsNothing(MyArray(i)) Then
                If Not MyArray(i).StartsWith("#") Then
                    totButs = i + 1
                End If
            End If
        Next
        If totButs > iMinWidth Then iMinWidth = totButs


        iWidOrg = pnl.Width \ iMinWidth
        Dim blnVisible As Boolean = True
        Dim ButPage_called As String = String.Empty
        Dim ButPageDisplay As String = String.Empty
        Dim ButImage As String = String.Empty
        Dim Auth As EnumPermission = EnumPermission.NotSet
        For i As Integer = 0 To MyArray.Count - 1
            If Not IsNothing(MyArray(i)) Then
                If IsNothing(buts(i)) Then
                    buts(i) = New but_IndentedRound
                    buts(i).Parent = pnl

                End If
                mA = Strings.Split(MyArray(i), ",")

                If mA(0).Trim.StartsWith("#") Then
                    Continue For
                End If
                blnVisible = CBool(mA(0).Trim)
                ButPage_called = mA(1)
                ButPageDisplay = mA(2)
                If ButPageDisplay = String.Empty Then
                    ButPageDisplay = ButPage_called
                End If
                ButImage = mA(3)
                Auth = CInt(mA(4).Trim)

                With buts(i)
                    .Left = i * iWidOrg
                    .Width = iWidOrg
                    .Top = 1
                    .Height = pnl.Height - (.Top * 2)

                    Set_PageMenuButton_New(buts(i), ButImage)
                    .Text = ButPageDisplay
                    .Tag = ButPage_called
                    .Enabled = blnVisible
                    .AuthTask = Auth
                    .HelpIndex = .Text
                    .BringToFront()
                    .Visible = True
                    .Invalidate()
                    .Style = but_IndentedRound.eStyle.Normal
                    .Parent = pnl

                    pnl.Controls.Add(buts(i))

                    .BringToFront()
                End With
            End If
        Next
    End Sub
End Module
