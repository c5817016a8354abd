''' <summary>
''' A list that drops down from the button that opened it: one button per item, VisibleButtons of
''' them at a time (the arrows page through longer lists), and the exit buttons beside. A choice
''' goes back as "Select|item" in Msg.dialogMessage, an exit button as its caption; closing
''' without either leaves Msg.dialogMessage as the caller set it.
''' </summary>
Public Class DropDownList
    Inherits System.Windows.Forms.Form

    Public Enum SelectionType
        SelectAndExit
        SelectOnly
    End Enum

    Public Enum ListVPos
        Bottom
        Top
    End Enum

    Public Enum ListHPos
        Right
        Left
    End Enum

    Public Property ListItems As New List(Of String)
    Public Property Selection As String = ""
    Public Property VisibleButtons As Integer = 5
    Public Property ButHeight As Integer = sn(40)
    Public Property HeaderText As String = ""
    Public Property SelectType As SelectionType = SelectionType.SelectAndExit
    ''' <summary>
    ''' Captions of the exit buttons, "|" between them.
    ''' </summary>
    Public Property ExitButtons As String = "Exit"
    ''' <summary>
    ''' The share of the width the list's buttons take; the exit buttons have the rest.
    ''' </summary>
    Public Property FuncButWidthPercent As Integer = 70
    Public Property CanLockButtons As Boolean = True
    Public Property ExitButtonsPos As Declarations.ButtonDirection = Declarations.ButtonDirection.Right
    Public Property ExitButtonsTopGutter As Integer = 0
    Public Property ButtonBorderColor As Color = Color.Empty
    ''' <summary>
    ''' The kind of value the list chooses (e.g. a task variable's Dropdown_Select).
    ''' </summary>
    Public Property DataType As EnumDataType = EnumDataType.List

    Private itemButtons As New List(Of but_ListButton)
    Private firstItem As Integer = 0
    Private butUp As but_SimpleButton
    Private butDown As but_SimpleButton

    ''' <summary>
    ''' Builds the list beside sender (below it for Bottom, with its right edge at sender's right
    ''' for Right), width pixels wide. selected marks the current item; with autoSelectFirst and
    ''' nothing marked, the first item is.
    ''' </summary>
    Public Sub LoadForm(ByVal owner As Control, ByVal width As Integer, ByVal sender As Control,
                        ByVal vPos As ListVPos, ByVal hPos As ListHPos,
                        Optional ByVal selected As String = "", Optional ByVal autoSelectFirst As Boolean = False)
        If selected <> "" Then Selection = selected
        If Selection = "" AndAlso autoSelectFirst AndAlso ListItems.Count > 0 Then Selection = ListItems(0)

        Me.FormBorderStyle = FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        Me.ShowInTaskbar = False
        If Me.BackColor = SystemColors.Control Then Me.BackColor = Skin.LightGray

        Dim spacer As Integer = sn(4)
        Dim exits As String() = ExitButtons.Split("|"c).Where(Function(x) x.Trim <> "").ToArray
        Dim listWidth As Integer = CInt(width * FuncButWidthPercent / 100.0)
        Dim exitWidth As Integer = width - listWidth - spacer
        Dim shown As Integer = Math.Max(1, Math.Min(VisibleButtons, ListItems.Count))
        Dim headerHeight As Integer = If(HeaderText <> "", ButHeight, 0)
        Dim paging As Boolean = ListItems.Count > VisibleButtons
        Dim pageRow As Integer = If(paging, ButHeight, 0)

        Me.Width = width + spacer * 2
        Me.Height = Math.Max(headerHeight + shown * (ButHeight + spacer) + pageRow + spacer,
                             ExitButtonsTopGutter + exits.Length * (ButHeight + spacer) + spacer)

        ' Place beside the sender, on screen.
        Dim senderRect As Rectangle = sender.RectangleToScreen(sender.ClientRectangle)
        Me.Left = If(hPos = ListHPos.Right, senderRect.Right - Me.Width, senderRect.Left)
        Me.Top = If(vPos = ListVPos.Bottom, senderRect.Bottom, senderRect.Top - Me.Height)
        Dim screenArea As Rectangle = Screen.FromControl(sender).WorkingArea
        If Me.Bottom > screenArea.Bottom Then Me.Top = senderRect.Top - Me.Height
        If Me.Top < screenArea.Top Then Me.Top = screenArea.Top
        If Me.Left < screenArea.Left Then Me.Left = screenArea.Left

        Dim listLeft As Integer = If(ExitButtonsPos = Declarations.ButtonDirection.Left, spacer + exitWidth + spacer, spacer)
        Dim exitLeft As Integer = If(ExitButtonsPos = Declarations.ButtonDirection.Left, spacer, spacer + listWidth + spacer)

        If HeaderText <> "" Then
            Dim header As New pnl_SimplePanel
            With header
                .Parent = Me
                Set_SimplePanel_New(header)
                .Text = HeaderText
                .SetBounds(listLeft, spacer, listWidth, ButHeight - spacer)
            End With
        End If

        For i As Integer = 0 To shown - 1
            Dim b As New but_ListButton
            With b
                .Parent = Me
                Set_SimpleListButton_New(b)
                .SetBounds(listLeft, headerHeight + spacer + i * (ButHeight + spacer), listWidth, ButHeight)
                If ButtonBorderColor <> Color.Empty Then .BorderFillBlend = New DaltaraControlClass(New Color() {ButtonBorderColor, ButtonBorderColor}, New Single() {0.0F, 1.0F})
                AddHandler .ButCLick, AddressOf Item_Click
            End With
            itemButtons.Add(b)
        Next

        If paging Then
            Dim arrowTop As Integer = headerHeight + spacer + shown * (ButHeight + spacer)
            butUp = AddFunctionButton("▲", listLeft, arrowTop, CInt(listWidth / 2) - spacer)
            butDown = AddFunctionButton("▼", listLeft + CInt(listWidth / 2), arrowTop, CInt(listWidth / 2))
        End If

        For i As Integer = 0 To exits.Length - 1
            AddFunctionButton(exits(i), exitLeft, ExitButtonsTopGutter + spacer + i * (ButHeight + spacer), exitWidth)
        Next

        ' The page that holds the current selection is shown first.
        Dim selIndex As Integer = ListItems.IndexOf(Selection)
        If selIndex >= shown Then firstItem = Math.Min(selIndex, ListItems.Count - shown)
        ShowItems()
    End Sub

    Private Function AddFunctionButton(ByVal caption As String, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer) As but_SimpleButton
        Dim b As New but_SimpleButton
        With b
            .Parent = Me
            Set_FunctionButton_New(b)
            .Text = caption
            .SetBounds(left, top, width, ButHeight)
            AddHandler .ButMouseUp, AddressOf Function_Click
        End With
        Return b
    End Function

    Private Sub ShowItems()
        For i As Integer = 0 To itemButtons.Count - 1
            Dim index As Integer = firstItem + i
            With itemButtons(i)
                .Visible = index < ListItems.Count
                If index < ListItems.Count Then
                    .Text = ListItems(index)
                    .Tag = ListItems(index)
                    .HLState = (ListItems(index) = Selection)
                End If
                .Invalidate()
            End With
        Next
    End Sub

    Private Sub Item_Click(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)
        SysTools.doBeep()
        Selection = CStr(sender.Tag)
        Msg.dialogMessage = "Select|" & Selection
        If SelectType = SelectionType.SelectAndExit Then
            Me.Close()
        Else
            ShowItems()
        End If
    End Sub

    Private Sub Function_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)
        SysTools.doBeep()
        If sender Is butUp Then
            firstItem = Math.Max(0, firstItem - itemButtons.Count)
            ShowItems()
        ElseIf sender Is butDown Then
            firstItem = Math.Min(ListItems.Count - itemButtons.Count, firstItem + itemButtons.Count)
            ShowItems()
        Else
            Msg.dialogMessage = sender.Text
            Me.Close()
        End If
    End Sub

End Class
