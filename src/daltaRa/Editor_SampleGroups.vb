Imports daltaRa.Skin_1.Skin
Imports daltaRa.Common
Imports daltaRa.Workflow
Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Tasks.Common
Imports daltaRa.Sampler

Partial Public Class Editor_SampleGroups
    Implements Interfaces_VB.iFormDisplay_New

    Private MyOwner As Form
    Private MyPageBase As Control
    Private headerPanel As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound   '<---Note order is important here
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

    Private sampleGroupItems As List(Of SampleGroupRelationship)
    Private lastSampleGroupItems As List(Of SampleGroupRelationship)
    Private groupListPanel As pnl_SimplePanel
    Public scrollHolder As pnl_SimplePanel
    Public scroller As pnl_SimplePanel
    Public upArrow As but_IndentedRound
    Public downArrow As but_IndentedRound
    Private exportSampleTableBtn As but_SimpleButton
    Private importSampleTableBtn As but_SimpleButton
    Private addRelationshipBtn As but_SimpleButton
    Private selectAllBtn As but_SimpleButton
    Private deleteSelectedBtn As but_SimpleButton
    Private sampleNamesRequiredByWorkflowOption As CheckBox
    Public sampleNamesRequiredByWorkflow As Boolean = False
    Private numberOfButtons As Integer = 0
    Private visibleButs As Integer = 5
    Private topBut As Integer = 0
    Private areScrollingList As Boolean = False
    Private highlightedColor As System.Drawing.Color = Green
    Private selectedRelationship As Integer = -1

    Private relationships As List(Of RelationshipData)
    Private lastRelationships As List(Of RelationshipData)

    Public MenuArray(8) As String
    Public but_Menu(8) As but_SimpleButton
    Private pnl_Menu As pnl_SimplePanel


#Region "New Page Creatioon Code"

    Private Enum EnumMenu
        AcceptChanges = 0
    End Enum

    Public Sub Loadform(ByVal sender As Form)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        ' Kept hidden while controls are built. The caller shows the form after Loadform returns.
        Visible = False

        MyOwner = sender

        Header_New.SetSize_New(Me, False, True, True, True)
        DisplayPageMenu()

        Dim pageText As String = "Sample Groups"
        MyPageBase = Me

        Try
            DrawHeader_New("Workflow Groups//" & pageText)
            headerPanel.Show()
            Header_New.SubHeaderText(headerPanel, pageText)
            ' 0 is a last index, so a workflow without saved relationships opens with one empty
            ' row.
            DisplayPage(0, True)

        Catch
            Close()
            Dispose()
            Throw
        End Try

        Me.Hide()
    End Sub

    Public Function GetAcceptChangesMenuButton() As but_SimpleButton
        Return but_Menu(EnumMenu.AcceptChanges)
    End Function

    Private Sub DrawHeader_New(ByVal header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, headerPanel, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(headerPanel, header_Text)
    End Sub

    Private Sub DisplayPageMenu()
        ' EnumMenu values index both MenuArray and but_Menu, so the two arrays must stay aligned.
        MenuArray(EnumMenu.AcceptChanges) = (EnumMenu.AcceptChanges) & ",Accept Changes,,Blue," & (18).ToString

        Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
    End Sub
#End Region


    Private Sub Sample_Groups_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Graphics_Interpreter.Active_Form = Me
    End Sub

    Private Sub DisplayPage(Optional ByVal numOfListItems As Integer = 1, Optional ByVal setupNonListControls As Boolean = True, Optional inProcessOfDeleting As Boolean = False)

        Dim panelBackCol As Color = Skin.Panels.PanelColor
        groupListPanel = New pnl_SimplePanel
        groupListPanel.Parent = Me
        Set_SimplePanel_New(groupListPanel)
        With groupListPanel
            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderFillBlend = New DaltaraControlClass({Skin.DarkOrange, Skin.DarkOrange}, {0.0F, 1.0F})
            .BackColor = System.Drawing.Color.Transparent
            .ColorFillSolid = panelBackCol
            .Corners.All = sn(15)
            .TextMargin = New System.Windows.Forms.Padding(10)
            .TextAlign = System.Drawing.ContentAlignment.TopCenter
            .SetBounds(sn(160), sn(120), sn(674), sn(380))
            .Text = "Select the respective output group of each sample group"
            .Font = eFont.Font("Arial Narrow", sn(14), FontStyle.Regular)
            .ForeColor = Skin.LightWhite
            .Style = pnl_SimplePanel.eStyle.Task
            .AuxSpacePercent = 10.0F
            .AuxFont = eFont.Font("Arial Narrow", sn(8), FontStyle.Italic)
            .AuxForeColor = Skin.DarkOrange
            .AuxTextAlign = ContentAlignment.BottomLeft
            .Enabled = True
            .Visible = True
        End With

        SetupGroupList()

        If setupNonListControls = True Then
            '****************************************************************
            'Setup Export Sample Table Button
            '****************************************************************
            exportSampleTableBtn = New but_SimpleButton
            With exportSampleTableBtn
                .Parent = Me
                Set_FunctionButton_New(exportSampleTableBtn, -1)
                .Visible = True
                .Text = "Export Sample Names"
                .SetBounds(sn(280), sn(520), sn(200), sn(40))
                .AuthTask = EnumPermission.EditorImportExportSampleNames
            End With
            AddHandler exportSampleTableBtn.Click, AddressOf ExportSampleTableBtn_Click


            '****************************************************************
            'Setup Import Sample Table Button
            '****************************************************************
            importSampleTableBtn = New but_SimpleButton
            With importSampleTableBtn
                .Parent = Me
                Set_FunctionButton_New(importSampleTableBtn, -1)
                .Visible = True
                .Text = "Import Sample Names"
                .SetBounds(sn(520), sn(520), sn(200), sn(40))
                .AuthTask = EnumPermission.EditorImportExportSampleNames
            End With
            AddHandler importSampleTableBtn.Click, AddressOf ImportSampleTableBtn_Click

            '****************************************************************
            'Setup Check Box Button
            '****************************************************************
            sampleNamesRequiredByWorkflowOption = New DynamicCheckBox
            With sampleNamesRequiredByWorkflowOption
                .Parent = Me
                .Checked = False
                .Visible = False
                .BackColor = Color.Transparent
                .ForeColor = Color.Black
                .Font = eFont.Font("Arial Narrow", sn(14), FontStyle.Regular)
                .Text = ".  Workflow requires Sample Name Table"
                .SetBounds(sn(80), sn(590), sn(330), sn(35))
            End With

            AddHandler sampleNamesRequiredByWorkflowOption.CheckedChanged, AddressOf SampleNamesRequiredByWorkflowOption_Changed
        End If

        '****************************************************************
        'Setup List items for Task List
        '****************************************************************
        InitializeGroupItems(numOfListItems, inProcessOfDeleting)
        ' ReCreateRelationshipsList sets this again afterwards from the actual row count.
        selectAllBtn.Enabled = IIf(numberOfButtons > 1, True, False)
    End Sub


    ' Initializes new relationship entries, if necessary.
    Private Sub InitializeGroupItems(Optional ByRef count As Integer = 0, Optional inProcessOfDeleting As Boolean = False)
        '****************************************************************
        'Create New Sample Table List
        '****************************************************************
        Helpers.SafeDisposeList(sampleGroupItems)
        sampleGroupItems = New List(Of SampleGroupRelationship)
        numberOfButtons = 0

        Dim relationshipsExist As Boolean = False
        ' While deleting, saved relationships are not reloaded; the caller fills the rows from the
        ' kept list instead.
        If Not inProcessOfDeleting Then
            If Not IsNothing(SavedRelationships.Instance.relationships) Then
                ' use persistent object
                relationships = SavedRelationships.Instance.Get_()

                If Not IsNothing(relationships) Then
                    If (relationships.Count > 0) Then
                        relationshipsExist = True
                        count = (relationships.Count - 1)
                    End If
                End If
            End If
        End If

        '****************************************************************
        'Create New Sample Table List ui, if first time through 
        '****************************************************************
        For i As Integer = 0 To count
            sampleGroupItems.Add(New SampleGroupRelationship)
            ' Setup receives the row's position, which comes back as TagEx and indexes
            ' sampleGroupItems, so rows must stay in list order.
            sampleGroupItems(i).Setup(numberOfButtons, Me)
            numberOfButtons += 1
        Next

        '****************************************************************
        'Populate existing entries with relationship data 
        '****************************************************************
        If relationshipsExist Then
            For i As Integer = 0 To relationships.Count - 1
                sampleGroupItems(i).SetRelationshipData(relationships(i))
            Next
            ' Rows loaded from saved data start out with nothing to accept.
            but_Menu(EnumMenu.AcceptChanges).Enabled = False
        End If
        If SavedChanges.deckGroupEditor_changesWereMade Then
            SavedChanges.deckGroupEditor_changesWereMade = False
            InformUserOfChanges()
        End If

        AdjustScrollerHeight()
    End Sub

    Private Sub AdjustScrollerHeight()
        ' Needs at least one row to read the row height. Example: 7 rows of height h make the
        ' inner panel 7h tall inside the fixed-height holder.
        scroller.Height = (numberOfButtons * sampleGroupItems(0).containerHeight)

        ' 5 matches visibleButs; up to five rows fit without scrolling.
        If numberOfButtons > 5 Then
            upArrow.Enabled = True
            downArrow.Enabled = True
        Else
            upArrow.Enabled = False
            downArrow.Enabled = False
        End If
    End Sub

    Private Function InformUserOfChanges() As Boolean
        Return False

    End Function

    Public Function GetOwnerForm() As Editor_Workflow
        ' Converts to Editor_Workflow, so the form passed to Loadform must be one.
        Return MyOwner
    End Function

    Private Function GetListOf_ListButtons() As List(Of but_ListButton)
        Dim lb As New List(Of but_ListButton)
        For i As Integer = 0 To sampleGroupItems.Count - 1
            lb.Add(New but_ListButton)
            lb(i) = sampleGroupItems(i).container
        Next

        Return lb
    End Function

    Private Sub SetupGroupList()

        Dim panelBackCol As Color = Skin.Panels.PanelColor

        Dim ParentsLoc As Point
        ParentsLoc = groupListPanel.Location

        scrollHolder = New pnl_SimplePanel
        scrollHolder.Parent = Me
        Skin_1.Set_SimplePanel_New(scrollHolder)
        With scrollHolder
            .BorderShow = False
            .BorderWidth = sn(1)
            .BorderFillBlend = New DaltaraControlClass({Skin.DarkOrange, Skin.DarkOrange}, {0.0F, 1.0F})
            .BackColor = panelBackCol
            .ColorFillSolid = panelBackCol
            .Corners.All = sn(15)
            .TextMargin = New System.Windows.Forms.Padding(10)
            .TextAlign = System.Drawing.ContentAlignment.TopCenter
            .SetBounds(ParentsLoc.X + sn(88), ParentsLoc.Y + sn(40), sn(500), sn(278))
            .Text = ""
            .Font = eFont.Font("Arial Narrow", sn(14), FontStyle.Regular)
            .ForeColor = Skin.LightWhite
            .Style = pnl_SimplePanel.eStyle.Task
            .AuxSpacePercent = 10.0F
            .AuxFont = eFont.Font("Arial Narrow", sn(8), FontStyle.Italic)
            .AuxForeColor = Skin.DarkOrange
            .AuxTextAlign = ContentAlignment.BottomLeft
            .Enabled = True
            .Visible = True
            .BringToFront()
        End With

        scroller = New pnl_SimplePanel
        scroller.Parent = scrollHolder
        Set_SimplePanel_New(scroller)
        With scroller
            .SetBounds(sn(12), sn(0), scrollHolder.Width - sn(24), scrollHolder.Height - sn(0))
            .BackColor = Color.Transparent
            .BringToFront()
        End With

        '****************************************************************
        'Setup Up Arrow
        '****************************************************************
        upArrow = New but_IndentedRound
        upArrow.Parent = Me
        Set_ArrowButton_New(upArrow, ButtonDirection.Up)
        upArrow.Tag = "List"
        upArrow.Enabled = True
        upArrow.ScrollPause = 200
        upArrow.ScrollAccelRate = 20
        upArrow.SetBounds(groupListPanel.Left + groupListPanel.Width + sn(5), groupListPanel.Top + sn(130), sn(40), sn(40))
        upArrow.AuthTask = EnumPermission.Always
        upArrow.BringToFront()

        AddHandler upArrow.ButCLick, AddressOf UpArrow_Click

        '****************************************************************
        'Setup Down Arrow
        '****************************************************************
        downArrow = New but_IndentedRound
        downArrow.Parent = Me
        Set_ArrowButton_New(downArrow, ButtonDirection.Down)
        downArrow.Enabled = True
        downArrow.ScrollPause = 200
        downArrow.ScrollAccelRate = 20
        downArrow.SetBounds(groupListPanel.Left + groupListPanel.Width + sn(5), groupListPanel.Top + sn(210), sn(40), sn(40))
        downArrow.AuthTask = EnumPermission.Always
        downArrow.BringToFront()

        AddHandler downArrow.ButCLick, AddressOf DownArrow_Click

        '****************************************************************
        'Setup Add Relationship Button
        '****************************************************************
        addRelationshipBtn = New but_SimpleButton
        With addRelationshipBtn
            .Parent = Me
            Set_FunctionButton_New(addRelationshipBtn, -1)
            .Visible = True
            .Text = "Add Relationship"
            .SetBounds(groupListPanel.Left + sn(10), groupListPanel.Top + groupListPanel.Height - sn(45), sn(150), sn(40))
            .BackColor = panelBackCol
            .BringToFront()
            .AuthTask = EnumPermission.EditorSampleRelationships
        End With

        AddHandler addRelationshipBtn.ButMouseUp, AddressOf AddRelationshipBtn_Click

        '****************************************************************
        'Setup Select All Button
        '****************************************************************
        selectAllBtn = New but_SimpleButton
        With selectAllBtn
            .Parent = Me
            Set_FunctionButton_New(selectAllBtn, -1)
            .Visible = True
            .Enabled = True
            .Text = "Select All"
            .SetBounds((groupListPanel.Left + groupListPanel.Width) - sn(110), groupListPanel.Top + groupListPanel.Height - sn(45), sn(100), sn(40))
            .BackColor = panelBackCol
            .BringToFront()
            .AuthTask = EnumPermission.EditorSampleRelationships
        End With

        AddHandler selectAllBtn.ButMouseUp, AddressOf SelectAllBtn_Click

        '****************************************************************
        'Setup Delete Selected Button
        '****************************************************************
        deleteSelectedBtn = New but_SimpleButton
        With deleteSelectedBtn
            .Parent = Me
            Set_FunctionButton_New(deleteSelectedBtn, -1)
            .Visible = True
            .Enabled = False
            .Text = "Delete Selected"
            .SetBounds((groupListPanel.Left + groupListPanel.Width) - sn(220), groupListPanel.Top + groupListPanel.Height - sn(45), sn(100), sn(40))
            .BackColor = panelBackCol
            .BringToFront()
            .AuthTask = EnumPermission.EditorSampleRelationships
        End With

        AddHandler deleteSelectedBtn.ButMouseUp, AddressOf DeleteSelectedBtn_Click
    End Sub

    Private Sub List_ScrollMouse(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        ScrollGesture(Nothing, 0, e.Delta)
        ' The wheel has no release event, so the flag is cleared straight away.
        areScrollingList = False
    End Sub

    Public Sub ScrollGesture(ByVal sender As but_ListButton, ByVal xVal As Single, ByVal YVal As Single)
        areScrollingList = True
        DoScrollGesture(sender, numberOfButtons, visibleButs, scroller, scrollHolder, upArrow, downArrow, YVal)
    End Sub

    Public Sub ScrollReleased(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Snaps the list to a whole row and records the new top row.
        topBut = DoScrollReleasedList(GetListOf_ListButtons, scroller, numberOfButtons - 1)
        SetArrows(topBut, visibleButs, numberOfButtons, upArrow, downArrow)
        areScrollingList = False
    End Sub

    Public Sub Container_Click(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)
        ' TagEx is the row position given to Setup.
        Dim senderIndex As Object = Convert.ToInt16(sender.TagEx)
        ' container.Tag holds the row's selected flag alongside HLState; both are toggled together
        ' and clicking again deselects.
        If Not sampleGroupItems(senderIndex).container.Tag Then
            sampleGroupItems(senderIndex).container.HLState = True
            sampleGroupItems(senderIndex).container.Tag = True
            sampleGroupItems(senderIndex).container.ColorFillSolid = highlightedColor
            sampleGroupItems(senderIndex).inputGroupButton.BackColor = highlightedColor
            sampleGroupItems(senderIndex).outputGroupButton.BackColor = highlightedColor
            sampleGroupItems(senderIndex).arrowImageButton.BackColor = highlightedColor

            UpdateDeleteAndSelectButtons()
        Else
            Dim mainScreenColor As Color = sampleGroupItems(senderIndex).mainBackColor
            sampleGroupItems(senderIndex).container.HLState = False
            sampleGroupItems(senderIndex).container.Tag = False
            sampleGroupItems(senderIndex).container.ColorFillSolid = mainScreenColor
            sampleGroupItems(senderIndex).inputGroupButton.BackColor = mainScreenColor
            sampleGroupItems(senderIndex).outputGroupButton.BackColor = mainScreenColor
            sampleGroupItems(senderIndex).arrowImageButton.BackColor = mainScreenColor

            UpdateDeleteAndSelectButtons()
        End If
    End Sub

    Private Sub UpdateDeleteAndSelectButtons()
        deleteSelectedBtn.Enabled = IIf(GetHighlightedCount() > 0, True, False)
        ' The button text selects the branch in SelectAllBtn_Click. With more than one row
        ' highlighted it offers to clear only those, and these three texts must match its Case
        ' labels.
        selectAllBtn.Text = IIf(GetHighlightedCount() > 1, "Un-Select Selected", "Select All")

        ' A single row cannot be meaningfully selected "all", so the button is disabled.
        If Not IsNothing(sampleGroupItems) And sampleGroupItems.Count = 1 Then
            selectAllBtn.Enabled = False
        Else
            selectAllBtn.Enabled = True
        End If
    End Sub

    Private Function GetHighlightedCount()
        Dim highlightedCount As Integer = 0
        For i As Integer = 0 To numberOfButtons - 1
            If Not IsNothing(sampleGroupItems(i)) And sampleGroupItems(i).container.HLState = True Then
                highlightedCount = highlightedCount + 1
            End If
        Next
        Return highlightedCount
    End Function

    Private Sub SetArrows(ByVal TheTopBut As Integer, ByVal VisButs As Integer, ByVal NoButs As Integer, ByRef UArrow As but_IndentedRound, ByRef DArrow As but_IndentedRound)
        If TheTopBut > 0 Then
            UArrow.Enabled = True
        Else
            UArrow.Enabled = False
        End If
        ' Down stays enabled while rows remain below the view. Example: 8 rows with top row 3
        ' gives 3 + 5 = 8, which is not less than 8, so it is disabled.
        If TheTopBut + VisButs < NoButs Then
            DArrow.Enabled = True
        Else
            DArrow.Enabled = False
        End If
    End Sub

    Friend Sub UpArrow_Click(ByVal sender As Object, ByVal e As EventArgs)

        If EditorSettings.ListTopBut > 0 Then
            upArrow.Enabled = True
            EditorSettings.ListTopBut -= 1
            ' Moving the inner panel up by the row's Top puts that row at the top of the holder.
            scroller.Top = -1 * GetListOf_ListButtons(EditorSettings.ListTopBut).Top
        End If
        SetArrows(EditorSettings.ListTopBut, visibleButs, numberOfButtons, upArrow, downArrow)
    End Sub

    Friend Sub DownArrow_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' Scrolls down only while a row remains below the last visible one.
        If EditorSettings.ListTopBut + visibleButs < numberOfButtons Then
            downArrow.Enabled = True
            EditorSettings.ListTopBut += 1
            scroller.Top = -1 * GetListOf_ListButtons(EditorSettings.ListTopBut).Top
        End If
        SetArrows(EditorSettings.ListTopBut, visibleButs, numberOfButtons, upArrow, downArrow)
    End Sub

    Friend Sub ImportSampleTableBtn_Click(ByVal sender As Object, ByVal e As EventArgs)
        If GlobalForms.we.ImportCSV_ToSampleTableList Then
            ' inProcessOfDeleting is False, so the rows are reloaded from the saved instance the
            ' import filled. setupRelationships is False because that reload already populated
            ' them.
            ReCreateRelationshipsList(SavedRelationships.Instance.relationships.Count, False, False)
        End If
    End Sub

    Friend Sub ExportSampleTableBtn_Click(ByVal sender As Object, ByVal e As EventArgs)
        GlobalForms.we.ExportCSV(False, False)
    End Sub

    Friend Sub InputGroupButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim clickedBtn As but_ListButton = CType(sender, but_ListButton)
        ' SetGroupData writes into this row when the deck display reports a choice, so it must be
        ' set before that display opens.
        selectedRelationship = clickedBtn.TagEx

        ' A click that ends a drag scroll is ignored. The flag is set by ScrollGesture and cleared
        ' on release.
        If Not areScrollingList Then
            headerPanel.Hide()
            GetOwnerForm.ShowDeckDisplayFromSampleGroups(sender, e, "Select Sample In")
            headerPanel.Show()
        End If
    End Sub

    Friend Sub OutputGroupButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim clickedBtn As but_ListButton = CType(sender, but_ListButton)
        selectedRelationship = clickedBtn.TagEx

        If Not areScrollingList Then
            headerPanel.Hide()
            GetOwnerForm.ShowDeckDisplayFromSampleGroups(sender, e, "Select Sample Out")
            headerPanel.Show()
        End If
    End Sub

    Friend Sub AddRelationshipBtn_Click(ByVal sender As Object, ByVal e As EventArgs)
        sampleGroupItems.Add(New SampleGroupRelationship)
        ' The new row's position is the current count, so it indexes the list entry just added.
        sampleGroupItems(numberOfButtons).Setup(numberOfButtons, Me)
        numberOfButtons += 1

        AdjustScrollerHeight()
        ' New rows are added at the end, so the view jumps there to show it.
        GoToBottomOfList()

        If numberOfButtons = 1 Then
            selectAllBtn.Enabled = False
        Else
            selectAllBtn.Enabled = True
        End If

    End Sub

    Private Sub GoToBottomOfList()
        If numberOfButtons > visibleButs Then
            downArrow.Enabled = False
            upArrow.Enabled = True
            ' Example: 7 rows and 5 visible gives top row 2, showing rows 2 to 6.
            EditorSettings.ListTopBut = numberOfButtons - visibleButs
            scroller.Top = -1 * GetListOf_ListButtons(numberOfButtons - visibleButs).Top
        End If
    End Sub

    Friend Sub SelectAllBtn_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim tempButtonText As but_SimpleButton = CType(sender, but_SimpleButton)
        ' Behaviour depends on the current button text. Un-Select All and Un-Select Selected both
        ' end with Select All and Delete disabled.
        Select Case tempButtonText.Text
            Case "Select All"
                For i As Integer = 0 To numberOfButtons - 1
                    sampleGroupItems(i).container.HLState = True
                    sampleGroupItems(i).container.Tag = True
                    sampleGroupItems(i).container.ColorFillSolid = highlightedColor
                    sampleGroupItems(i).inputGroupButton.BackColor = highlightedColor
                    sampleGroupItems(i).outputGroupButton.BackColor = highlightedColor
                    sampleGroupItems(i).arrowImageButton.BackColor = highlightedColor
                Next

                tempButtonText.Text = "Un-Select All"
                tempButtonText.Refresh()

                deleteSelectedBtn.Enabled = True

            Case "Un-Select All"
                For i As Integer = 0 To numberOfButtons - 1
                    sampleGroupItems(i).container.HLState = False
                    sampleGroupItems(i).container.Tag = False
                    sampleGroupItems(i).container.ColorFillSolid = sampleGroupItems(i).mainBackColor
                    sampleGroupItems(i).inputGroupButton.BackColor = sampleGroupItems(i).mainBackColor
                    sampleGroupItems(i).outputGroupButton.BackColor = sampleGroupItems(i).mainBackColor
                    sampleGroupItems(i).arrowImageButton.BackColor = sampleGroupItems(i).mainBackColor
                Next

                tempButtonText.Text = "Select All"
                tempButtonText.Refresh()

                deleteSelectedBtn.Enabled = False

            Case "Un-Select Selected"
                For i As Integer = 0 To numberOfButtons - 1
                    If sampleGroupItems(i).container.HLState = True Then
                        sampleGroupItems(i).container.HLState = False
                        sampleGroupItems(i).container.Tag = False
                        sampleGroupItems(i).container.ColorFillSolid = sampleGroupItems(i).mainBackColor
                        sampleGroupItems(i).inputGroupButton.BackColor = sampleGroupItems(i).mainBackColor
                        sampleGroupItems(i).outputGroupButton.BackColor = sampleGroupItems(i).mainBackColor
                        sampleGroupItems(i).arrowImageButton.BackColor = sampleGroupItems(i).mainBackColor
                    End If
                Next

                tempButtonText.Text = "Select All"
                tempButtonText.Refresh()

                deleteSelectedBtn.Enabled = False
        End Select
    End Sub

    Private Function Relationships_Exist() As Boolean
        If IsNothing(relationships) Then
            Return False
        End If

        If Not IsNothing(relationships) Then
            If relationships.Count = 0 Then
                Return False
            Else
                For i As Integer = 0 To relationships.Count - 1
                    If Not relationships(i).EntryIsEmpty Then
                        Return True
                    End If
                Next
                Return False
            End If
        Else
            Return True
        End If
    End Function

    Friend Sub DeleteSelectedBtn_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim count As Object = 0
        Dim reletionshipsExist As Boolean = Relationships_Exist()

        Dim isNotSelectedAndHasGroups As Boolean = False
        ' Looks for any row that will survive the delete and still has both groups set.
        For i As Integer = 0 To numberOfButtons - 1
            If Not sampleGroupItems(i).IsSelected() Then
                If Not (sampleGroupItems(i).Get_wfGroupIndexIn = -1) And Not (sampleGroupItems(i).Get_wfGroupIndexOut = -1) Then
                    isNotSelectedAndHasGroups = True
                    Exit For
                End If
            End If
        Next

        'only show dialog if deleting will break incomplete relationships
        'that is to say, remove all relationships means what you think it means
        'and there is no concept of a partial deletion in that case
        If Not isNotSelectedAndHasGroups Then
            If reletionshipsExist Then

                Msg.dialogMessage = ""
                Msg.dialogReply = DialogResult.None

                FrmDialog.DisplayMessage("WARNING" & vbCrLf & vbCrLf & "Removing all Relationships will remove all Sample Table data from this workflow." & vbCrLf & "If you want the relationships back you will need to re-select " & _
                                         "relationships, Export then Import again.", "Remove All Sample Table Data|Cancel", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                FrmDialog.ShowDialog(Me)

                ' Cancel returns before any list is touched and clears the button highlight.
                If Msg.dialogReply = DialogResult.Cancel Then
                    Msg.dialogMessage = ""
                    Msg.dialogReply = DialogResult.None
                    sender.HLState = False
                    Exit Sub
                End If

                Msg.dialogMessage = ""
                Msg.dialogReply = DialogResult.None
            End If
        End If


        ' Keeps the pre-delete lists so Back_Click can offer Discard Changes. These are new list
        ' objects holding the same entries.
        If reletionshipsExist Then

            Helpers.SafeDisposeList(lastRelationships)
            Helpers.SafeDisposeList(lastSampleGroupItems)

            lastRelationships = New List(Of RelationshipData)(relationships)
            lastSampleGroupItems = New List(Of SampleGroupRelationship)(sampleGroupItems)
        End If

        Helpers.SafeDisposeList(relationships)
        relationships = New List(Of RelationshipData)

        For i As Integer = 0 To numberOfButtons - 1
            If sampleGroupItems(i).IsSelected = False Then
                relationships.Add(sampleGroupItems(i).GetRelationshipData)
                count += 1
            End If
        Next

        ' inProcessOfDeleting stops the saved relationships from being reloaded over the kept
        ' rows.
        ReCreateRelationshipsList(count, True, True)
        If reletionshipsExist Then
            ' A delete on an empty list leaves nothing to accept.
            but_Menu(EnumMenu.AcceptChanges).Enabled = True
        End If
    End Sub

    Private Sub ReCreateRelationshipsList(ByVal numOfButtons As Integer, Optional ByVal inProcessOfDeleting As Boolean = False, Optional ByVal setupRelationships As Boolean = True)
        ' Keeps the header, menu, export and import buttons and the check box. The list panel,
        ' arrows and list buttons are rebuilt by DisplayPage.
        ExitCleanUp(False, False)
        ' Converts a row count to the last index InitializeGroupItems expects. Example: 4 kept
        ' gives 3 and builds 4 rows, and 0 kept gives 0 and builds one empty row.
        DisplayPage(IIf(numOfButtons < 1, 0, numOfButtons - 1), False, inProcessOfDeleting)

        ' Recounted from the list, because DisplayPage may build one empty row even when nothing
        ' was kept.
        numberOfButtons = sampleGroupItems.Count
        If numberOfButtons <= visibleButs Then
            downArrow.Enabled = False
            upArrow.Enabled = False
        Else
            downArrow.Enabled = True
            upArrow.Enabled = False

            ' The rebuilt list always opens scrolled to the first row.
            EditorSettings.ListTopBut = 0
            scroller.Top = -1 * GetListOf_ListButtons(EditorSettings.ListTopBut).Top
        End If

        deleteSelectedBtn.Enabled = False
        selectAllBtn.Text = "Select All"
        If numberOfButtons = 1 Then
            selectAllBtn.Enabled = False
        Else
            selectAllBtn.Enabled = True
        End If

        ' Each row takes the entry at its own position. When nothing was kept, the single empty
        ' row is left blank.
        If setupRelationships Then
            If relationships.Count > 0 Then
                For i As Integer = 0 To numberOfButtons - 1
                    sampleGroupItems(i).SetRelationshipData(relationships(i))
                Next
            End If
        End If
    End Sub

    Friend Sub SampleNamesRequiredByWorkflowOption_Changed(ByVal sender As Object, ByVal e As EventArgs)
        ' Flips rather than reading Checked, so it mirrors the box only while both start False as
        ' DisplayPage sets them. The box is not rebuilt on list refresh.
        sampleNamesRequiredByWorkflow = Not sampleNamesRequiredByWorkflow
    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        If but_Menu(EnumMenu.AcceptChanges).Enabled Then
            ' Msg is shared dialog state, so it is reset before showing and after reading the
            ' reply.
            Msg.dialogMessage = ""
            Msg.dialogReply = DialogResult.None

            FrmDialog.DisplayMessage("There are unsaved changes!", "Save Changes|Discard Changes|Cancel", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)

            FrmDialog.ShowDialog(Me)

            If Msg.dialogReply = DialogResult.Cancel Then
                Msg.dialogMessage = ""
                Msg.dialogReply = DialogResult.None
                sender.HLState = False
                Exit Sub
            Else
                ' The chosen button comes back in Msg.dialogMessage in upper case, so these
                ' strings must match the labels passed to DisplayMessage.
                If Msg.dialogMessage = "DISCARD CHANGES" Then
                    ' Discard only restores state when a delete snapshot exists. The restored list
                    ' is also written back to the saved instance.
                    If Not IsNothing(lastRelationships) Then
                        Helpers.SafeDisposeList(relationships)
                        Helpers.SafeDisposeList(sampleGroupItems)

                        relationships = New List(Of RelationshipData)(lastRelationships)
                        sampleGroupItems = New List(Of SampleGroupRelationship)(lastSampleGroupItems)

                        SavedRelationships.Instance.Set_(lastRelationships)
                        ReCreateRelationshipsList(sampleGroupItems.Count, False, True)
                    End If
                ElseIf Msg.dialogMessage = "SAVE CHANGES" Then
                    SaveChanges()
                    PostSaveValidate(False)
                End If
            End If

            Msg.dialogMessage = ""
            Msg.dialogReply = DialogResult.None

        End If

        If Not IsNothing(GlobalForms.ge) Then
            GlobalForms.ge._fromSampleTableScreen = False
        End If

        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Navigate.ToString, New Object() {
                                      sender.Text})
        sender.HLState = False
        Transition.fade_out(Me, 2)
        Hide()
    End Sub

    Private Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
        'scroll up in code to enumerations where menu................
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Navigate.ToString, New Object() {
                                      sender.Text})
        ' The tag is the label set in DisplayPageMenu, so the two texts must stay equal.
        Select Case sender.Tag.ToString
            Case "Accept Changes"
                SaveChanges()

                ' The result is not acted on. Failures are already in the validator, and the
                ' screen closes either way.
                If Not PostSaveValidate(False) Then
                    System.Diagnostics.Debug.Print("FAILED SAMPLE GROUP SAVE/VALIDATION  This error message should never occur we returned without calling post save validate")
                End If

                Me.Close()
                Me.Dispose()

        End Select
    End Sub

    Private Sub SaveChanges()
        Helpers.SafeDisposeList(relationships)
        relationships = New List(Of RelationshipData)
        For i As Integer = 0 To numberOfButtons - 1
            ' Saving keeps complete and one-sided rows and drops rows with neither side set.
            If sampleGroupItems(i).HaveCompletedRelationship Or sampleGroupItems(i).HavePartiallyCompletedRelationship Then
                relationships.Add(sampleGroupItems(i).GetRelationshipData)
            End If
        Next

        ' The saved instance gets its own list object, separate from relationships, which is
        ' replaced on the next save or delete.
        Dim relationshipsCopyFromSamplGroup As New List(Of RelationshipData)(relationships)
        SavedRelationships.Instance.Set_(relationshipsCopyFromSamplGroup)

        ' With nothing left, the workflow's relationships and any sample table validator errors
        ' are cleared as well.
        If (relationships.Count = 0) Then
            AppGlobals.loadedWorkflowHasSampleTableRelationships = False
            EditWorkFlow.ClearSampleTableRelationships()
            ClearAllSampleTableErrorsFromValidator()
        End If

        AppGlobals.loadedWorkflowHasSampleTableRelationships = IIf(relationshipsCopyFromSamplGroup.Count > 0, True, False)
        GlobalForms.we.NeedToValidate = True
    End Sub

    Public Function PostSaveValidate(Optional showErrorPopup As Boolean = True) As Boolean
        ' Earlier sample table errors are cleared first, so a passing validation leaves none
        ' behind.
        ClearAllSampleTableErrorsFromValidator()
        Dim valErr As String = ""
        ' Skips the deck group name and type check and both unsaved-change checks, since it runs
        ' right after saving. Without a popup, the message is sent to the validator.
        If Not ValidateSampleTableRelationships(False, True, showErrorPopup, valErr, True, True, True) Then
            AddErrorIntoValidator(valErr)
            Return False
        End If

        Return True
    End Function

    Public Sub ClearAllSampleTableErrorsFromValidator()
        ' Removes only entries carrying the sample table marker. The global error flag is cleared
        ' only when no other validator errors remain.
        wfValidator.Instance.Clear_GeneralError_Validation_Status("[Sample~Table]")
        If wfValidator.GeneralError_Validation_Status.Count = 0 Then
            Validation.Errorsfound = False
        End If
    End Sub

    Public Sub AddErrorIntoValidator(errorStr As String)
        Dim count As Integer = wfValidator.GeneralError_Validation_Status.Count
        Dim foundError As Boolean = False

        ' The ". . " collapse runs before line breaks are converted. So it only catches text
        ' already built with ". " separators, such as the leading ". . " a validator-mode type
        ' error gets from an empty heading.
        errorStr = errorStr.Replace(". . ", " ")
        ' Validator entries are single-line, so each CR/LF becomes ". ". Example: "A" & vbCrLf &
        ' "B" becomes "A. B".
        errorStr = errorStr.Replace(vbCrLf, ". ")

        For i As Integer = 0 To count - 1
            ' Skips adding when an existing entry already contains this text, so repeated
            ' validation does not stack duplicates.
            If wfValidator.GeneralError_Validation_Status(i).ErrorText.Contains(errorStr) Then
                foundError = True
                Exit For
            End If
        Next

        If Not foundError Then
            Dim errObj As wfValidator.ValidationStatus = New wfValidator.ValidationStatus
            ' The "[Sample~Table]" marker must match the one
            ' ClearAllSampleTableErrorsFromValidator removes by.
            errObj.ErrorText = "<point> [Sample~Table] " & errorStr
            wfValidator.GeneralError_Validation_Status.Add(errObj)
            Validation.Errorsfound = True

            errObj = Nothing
        End If

    End Sub

    Public Sub SetGroupData(ByVal groupName As String, ByVal groupIndex As Integer, ByVal groupColor As Color, ByVal isInput As Boolean)
        If isInput Then
            ' selectedRelationship is -1 until an input or output button has been clicked.
            sampleGroupItems(selectedRelationship).Set_Input_Data(groupName, groupIndex, groupColor)
        Else
            sampleGroupItems(selectedRelationship).Set_Output_Data(groupName, groupIndex, groupColor)
        End If
    End Sub

    Public Function GetRelationshipDataList() As List(Of RelationshipData)
        Dim relationshipList As New List(Of RelationshipData)

        For i As Integer = 0 To (numberOfButtons - 1)
            If sampleGroupItems(i).HaveCompletedRelationship Then
                relationshipList.Add(sampleGroupItems(i).GetRelationshipData)
            End If
        Next

        Return relationshipList
    End Function

    Public Function GetRelationshipDataListOfIncompleteRelationships(ByRef cells As String) As List(Of RelationshipData)
        Dim relationshipList As New List(Of RelationshipData)

        For i As Integer = 0 To (numberOfButtons - 1)
            ' Rows with exactly one side set. cells is appended to, so callers pass an empty
            ' string, and the trailing ", " is trimmed. Example: rows 1 and 3 give "2, 4" after
            ' the 1-based shift.
            If sampleGroupItems(i).HavePartiallyCompletedRelationship And Not sampleGroupItems(i).HaveCompletedRelationship Then
                relationshipList.Add(sampleGroupItems(i).GetRelationshipData)
                cells = cells & CStr(i + 1) & ", "
            End If
        Next
        cells = cells.TrimEnd(",", " ")

        Return relationshipList
    End Function

    ''' <summary>
    ''' Clears only the side that used the group, so rows may become one-sided. The same group index
    ''' is removed from the saved instance too.
    ''' </summary>
    Public Sub RemoveDeckGroupFromRelationshipsList(ByRef deckGroupIndex As Integer)
        For i As Integer = 0 To (sampleGroupItems.Count - 1)
            If sampleGroupItems(i).Get_wfGroupIndexIn = deckGroupIndex Then
                sampleGroupItems(i).Reset_InputButton()
            End If
            If sampleGroupItems(i).Get_wfGroupIndexOut = deckGroupIndex Then
                sampleGroupItems(i).Reset_OutputButton()
            End If
        Next

        SavedRelationships.Instance.RemoveGroupsWithGroupIndex(deckGroupIndex)
    End Sub

    ''' <summary>
    ''' Renames the group on screen and in the saved instance so both stay in step.
    ''' </summary>
    Public Sub UpdateDeckGroupNameInRelationshipList(ByRef deckGroupIndex As Integer, ByVal newName As String)
        For i As Integer = 0 To (sampleGroupItems.Count - 1)
            If sampleGroupItems(i).Get_wfGroupIndexIn = deckGroupIndex Then
                sampleGroupItems(i).Update_InputButton_GroupName(newName)
            End If
            If sampleGroupItems(i).Get_wfGroupIndexOut = deckGroupIndex Then
                sampleGroupItems(i).Update_OutputButton_GroupName(newName)
            End If
        Next

        SavedRelationships.Instance.UpdateGroupNameByGroupIndex(deckGroupIndex, newName)
    End Sub

    ''' <summary>
    ''' Runs checks in a fixed order and returns False on the first failure, leaving that message in
    ''' errorString. The checks are unsaved edits, then incomplete rows, then per relationship: same
    ''' group, group types, sample names and types, and task use with vial counts.
    ''' </summary>
    Public Function ValidateSampleTableRelationships(Optional ByVal areExporting As Boolean = True, Optional skipDeckGroupNameAndTypeCheck As Boolean = False, Optional showErrorPopups As Boolean = True, Optional ByRef errorString As String = "", _
                                                     Optional ignoreSaveError As Boolean = False, Optional ignoreAcceptChangesSaveError As Boolean = False, Optional errorStringIsForValidator As Boolean = False)
        Dim errorHeading As String = IIf(areExporting, "Sample Groups Export Error", "Sample Groups Error")
        ' Popups get line breaks. Validator text is kept on one line with ". " between parts.
        Dim seperator As String = IIf(showErrorPopups, vbCrLf, ". ")

        '**************************************
        'Check for unsaved changes
        '**************************************
        If GetAcceptChangesMenuButton.Enabled And Not ignoreAcceptChangesSaveError Then
            errorString = "There are unsaved changes in the Sample Group List" & seperator & "Please save changes before " & IIf(areExporting, "exporting", "running") & " then try again"
            If showErrorPopups Then GlobalForms.we.ShowSimpleErrorWith_OK_Button(errorHeading & vbCrLf & vbCrLf & errorString)
            Return False
        End If

        If Editor_Workflow.needToSave And Not ignoreSaveError Then
            errorString = "Sample Group validation cannot be run while unsaved workflow changes exist" & seperator & "Please save workflow then try to Run again"
            If showErrorPopups Then GlobalForms.we.ShowSimpleErrorWith_OK_Button(errorHeading & vbCrLf & vbCrLf & errorString)
            Return False
        End If

        '**************************************
        'Check for Incomplete relationships
        '**************************************
        Dim cells As String = ""
        ' cells collects 1-based row positions of rows with only one side set, such as "2, 5".
        Dim partialRelationships As List(Of RelationshipData) = GetRelationshipDataListOfIncompleteRelationships(cells)
        If partialRelationships.Count > 0 Then
            errorString = "Incomplete relationships exist in Sample list at " & IIf(partialRelationships.Count > 1, "positions", "position") & seperator & cells _
                & seperator & "Either complete " & IIf(partialRelationships.Count > 1, "these entries", "this entry") & " or delete " & IIf(partialRelationships.Count > 1, "them", "it") & " then try again"
            If showErrorPopups Then GlobalForms.we.ShowSimpleErrorWith_OK_Button(errorHeading & vbCrLf & vbCrLf & errorString)
            Return False
        End If

        '**************************************
        'Check for invalid workflow
        '**************************************
        Dim taskList As List(Of wfTaskBase) = EditWorkFlow.GetTaskList
        Dim inputDG As wfDeckGroup = Nothing
        Dim auxDG As wfDeckGroup = Nothing
        Dim outputDG As wfDeckGroup = Nothing
        Dim tempDG As wfDeckGroup = Nothing
        ' Only complete relationships reach the per-relationship checks; partial ones were already
        ' rejected above.
        Dim relationshipList As List(Of RelationshipData) = GetRelationshipDataList()

        Dim relationshipListCount As Integer = relationshipList.Count - 1

        Dim inputD As Integer = 0
        Dim outputD As Integer = 0
        Dim foundInput As Boolean = False  'we should not be able to re-assign groups from useing output dg as an input dg in table
        'but we can assign the same output group twice to two different inputs
        'so a failure results in a error say decrease input vials etc
        Dim foundOutput As Boolean = False
        Dim isError As Boolean = False
        Dim inputVialCount As Integer = 0
        Dim outputVialCount As Integer = 0
        Dim foundAuxGroup As Boolean
        Dim inputObjName As Object
        For i As Integer = 0 To relationshipListCount
            inputD = relationshipList(i).m_groupIndex_in
            outputD = relationshipList(i).m_groupIndex_out

            '*****************************************************************************
            'check for same input, output group 
            '*****************************************************************************
            If inputD = outputD Then
                errorString = "Input and Output groups are the same" & seperator & "Ensure Input group is an Input group and Output group is an Output group"
                If showErrorPopups Then GlobalForms.we.ShowSimpleErrorWith_OK_Button(errorHeading & vbCrLf & vbCrLf & errorString)
                Return False
            End If

            '*****************************************************************************
            'check for Input group type 
            '*****************************************************************************
            tempDG = CType(EditWorkFlow.DeckGroups(inputD), wfDeckGroup)
            ' The input side may be either an Input or an Aux group; the output side below must be
            ' an Output group.
            If Not DeckGroupHasType(tempDG, EnumGroupIs.Input) AndAlso Not DeckGroupHasType(tempDG, EnumGroupIs.Aux) Then
                ShowIncorrectGroupTypeAssignmentError(errorHeading, "Input/Aux", i + 1, showErrorPopups, errorString, errorStringIsForValidator)
                Return False
            End If

            '*****************************************************************************
            'check for OutputGroup type 
            '*****************************************************************************
            tempDG = CType(EditWorkFlow.DeckGroups(outputD), wfDeckGroup)
            If Not DeckGroupHasType(tempDG, EnumGroupIs.Output) Then
                ShowIncorrectGroupTypeAssignmentError(errorHeading, "Output", i + 1, showErrorPopups, errorString, errorStringIsForValidator)
                Return False
            End If

            '*****************************************************************************
            'check for sample name error entries (Invalid Sample End-of-Analysis Yield, 
            '“Invalid Input Sample Name, Type, Weight” or “Invalid Input Sample Type”.)
            '*****************************************************************************
            If Not skipDeckGroupNameAndTypeCheck Then
                Dim inputCount As Integer = CType((EditWorkFlow.DeckGroups(inputD)), wfDeckGroup).DeckObjects.Count
                ' Here tempDG is the output group, reassigned just above. Only as many output
                ' vials as the input group holds are checked. Example: input 4 vials, output 6
                ' means output vials 0 to 3 are checked and 4 and 5 are not.
                For k As Integer = 0 To CType(tempDG, wfDeckGroup).DeckObjects.Count - 1

                    If k >= inputCount Then
                        Exit For
                    End If

                    If CType(tempDG, wfDeckGroup).DeckObjects(k).SampleName = "" Or CType(tempDG, wfDeckGroup).DeckObjects(k).SampleType = "" Then

                        inputObjName = IIf(CType(tempDG, wfDeckGroup).DeckObjects(k).SampleName = "", "Sample Name", "Sample Type")

                        errorString = inputObjName & " is missing from deck group " & outputD.ToString & seperator & _
                        "If loading a workflow that contains Sample Group Data you must import a Sample Table before running so " & _
                        "from the Workflow Editor: Click 'Sample Groups' then click 'Import Sample Names'" & _
                        seperator & "If adding Sample Relationships to a workflow for the first time you must Export the " & _
                        "Sample Relationships from the Workflow Editor: Click 'Sample Groups' then click 'Export Sample Names' then " & _
                        "open exported file in external editor to add to [Sample Name] and [Type] columns then import the edited " & _
                        "file by clicking 'Import Sample Names' to import the new Sample Names and Types"

                        If showErrorPopups Then GlobalForms.we.ShowSimpleErrorWith_OK_Button(errorHeading & vbCrLf & vbCrLf & errorString)
                        Return False
                    End If
                Next
            End If

            '*****************************************************************************
            'Check for sufficient output samples for input samples (Incorrect Output Sample Vial Count)
            '*****************************************************************************
            foundAuxGroup = False
            ' foundInput and foundOutput are not reset per task, so the input match and the output
            ' match may come from different tasks. The loop stops as soon as both have been seen,
            ' and the vial counts are those of the last matching tasks.
            For x As Integer = 0 To taskList.Count - 1
                foundAuxGroup = False
                inputDG = taskList(x).InputDeckGroup
                auxDG = taskList(x).AuxDeckGroup
                outputDG = taskList(x).OutputDeckGroup

                If Not IsNothing(auxDG) Then
                    If auxDG.GroupIndex = inputD Then
                        foundInput = True
                        inputVialCount = auxDG.DeckObjects.Count
                        foundAuxGroup = True
                    End If
                End If

                ' This runs after the aux check, so when one task has the group both as aux and as
                ' input, the input group's vial count wins.
                If Not IsNothing(inputDG) Then
                    If inputDG.GroupIndex = inputD Then
                        foundInput = True
                        inputVialCount = inputDG.DeckObjects.Count
                        foundAuxGroup = False
                    End If
                End If

                If Not IsNothing(outputDG) Then
                    If outputDG.GroupIndex = outputD Then
                        foundOutput = True
                        outputVialCount = outputDG.DeckObjects.Count
                    End If
                End If

                If foundInput And foundOutput Then
                    isError = True
                    Exit For
                End If
            Next

            '*****************************************************************************
            ' If error then inputs does not have enough vails to assign or output group not used so provide error
            '*****************************************************************************
            If isError Then
                ' An output group needs at least one vial per input vial. Example: input 8 and
                ' output 6 fails, while input 6 and output 8 passes and the flags are reset for
                ' the next relationship.
                If outputVialCount < inputVialCount Then
                    errorString = "The number of vials/samples in Output Deck Group " + outputD.ToString + " is less than Input Deck Group " + inputD.ToString & seperator & _
                                  "Increase the number of vials/samples in Output Deck Group " + outputD.ToString

                    If showErrorPopups Then GlobalForms.we.ShowSimpleErrorWith_OK_Button(errorHeading & vbCrLf & vbCrLf & errorString)
                    Return False
                Else
                    foundInput = False
                    foundOutput = False
                    isError = False
                End If
            Else
                ' Reached when no task uses the input group, no task uses the output group, or
                ' neither is used. Example: input unused and output 3 unused gives "2, 3"; only
                ' output 3 unused gives "3".
                Dim unusedDeckGroups As String = ""
                If foundInput = False Then
                    unusedDeckGroups = inputD.ToString & ", "
                End If
                If foundOutput = False Then
                    unusedDeckGroups = unusedDeckGroups & outputD.ToString
                End If
                unusedDeckGroups = unusedDeckGroups.TrimEnd(",", " ")
                errorString = "The Following deck groups are not selected in any tasks" & seperator & _
                              unusedDeckGroups & seperator & "Either select them for a task or delete relationship " & (i + 1).ToString & " from the Sample List then try again"

                If showErrorPopups Then GlobalForms.we.ShowSimpleErrorWith_OK_Button(errorHeading & vbCrLf & vbCrLf & errorString)
                Return False
            End If
        Next

        Return True
    End Function

    Private Function DeckGroupHasType(ByRef deckGroup As wfDeckGroup, ByRef groupType As EnumGroupIs) As Boolean
        Dim groupTypes As List(Of GroupTypeList) = deckGroup.GroupTypesAre

        For i As Integer = 0 To groupTypes.Count - 1
            If groupTypes(i).GroupType = groupType Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Sub ShowIncorrectGroupTypeAssignmentError(errorHeading As String, groupDesc As String, relationshipNum As Integer, Optional showErrorPopups As Boolean = True, Optional ByRef errorString As String = "",
                                                      Optional errorStringIsForValidator As Boolean = False)
        Dim seperator As String = IIf(showErrorPopups, vbCrLf, ". ")
        ' {0} is the heading only for popups. With ". " as the separator and an empty heading,
        ' validator text starts with ". . ".
        errorString = String.Format("{0}{3}{3}Relationship {1} has an {2} Group set which is not an {2} group{3}Either Select an {2} Group for Relationship entry {1} or delete the entry", IIf(showErrorPopups, errorHeading, ""),
                                    relationshipNum, groupDesc, seperator)
        If showErrorPopups Then GlobalForms.we.ShowSimpleErrorWith_OK_Button(errorString)

        ' For the validator, the text is replaced by a single fixed sentence without the heading
        ' or separators.
        If errorStringIsForValidator Then
            errorString = String.Format("Relationship {0} has an {1} Group set which is not an {1} group. Either Select an {1} Group for Relationship entry {0} or delete the entry.",
                                        relationshipNum, groupDesc, seperator)
        End If
    End Sub


    Private Sub Editor_SampleTable__Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetPos(Me)
    End Sub

    Private Sub Editor_SampleTable__FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ExitCleanUp(True)
    End Sub

    Private Sub ExitCleanUp(Optional ByVal cleanupMenuObjects As Boolean = True, Optional ByVal cleanupNonListObjects As Boolean = True)
        ' False when only the list is rebuilt, so the import and export buttons and the check box
        ' survive.
        If cleanupNonListObjects Then
            '*************************************************
            'Remove Export Sample Button
            '*************************************************
            If Not IsNothing(exportSampleTableBtn) Then
                RemoveHandler exportSampleTableBtn.Click, AddressOf ExportSampleTableBtn_Click
                exportSampleTableBtn = Nothing
            End If

            '*************************************************
            'Remove Import Sample Button
            '*************************************************
            If Not IsNothing(importSampleTableBtn) Then
                RemoveHandler importSampleTableBtn.Click, AddressOf ImportSampleTableBtn_Click
                importSampleTableBtn = Nothing
            End If

            '*************************************************
            'Dispose of sampleNamesRequiredByWorkflowOption object
            '*************************************************
            If Not IsNothing(sampleNamesRequiredByWorkflowOption) Then
                RemoveHandler sampleNamesRequiredByWorkflowOption.CheckedChanged, AddressOf SampleNamesRequiredByWorkflowOption_Changed
                sampleNamesRequiredByWorkflowOption = Nothing
            End If
            Helpers.SafeDispose(sampleNamesRequiredByWorkflowOption)
        End If


        '*****************************************************************
        'Removes Up Arrow button entry
        '*****************************************************************
        If Not IsNothing(upArrow) Then
            RemoveHandler upArrow.ButCLick, AddressOf UpArrow_Click
            upArrow.Dispose()
            upArrow = Nothing
        End If

        '*****************************************************************
        'Removes Down Arrow button entry
        '*****************************************************************
        If Not IsNothing(downArrow) Then
            RemoveHandler downArrow.ButCLick, AddressOf DownArrow_Click
            downArrow.Dispose()
            downArrow = Nothing
        End If

        '*****************************************************************
        'Removes Add Relationship button entry
        '*****************************************************************
        If Not IsNothing(addRelationshipBtn) Then
            RemoveHandler addRelationshipBtn.ButMouseUp, AddressOf AddRelationshipBtn_Click
            addRelationshipBtn = Nothing
        End If

        '*****************************************************************
        'Removes Delete Relationships button entry
        '*****************************************************************
        If Not IsNothing(deleteSelectedBtn) Then
            RemoveHandler deleteSelectedBtn.ButMouseUp, AddressOf DeleteSelectedBtn_Click
            deleteSelectedBtn.Dispose()
            deleteSelectedBtn = Nothing
        End If

        '*****************************************************************
        'Remove Select All Relationships button entry
        '*****************************************************************
        If Not IsNothing(selectAllBtn) Then
            RemoveHandler selectAllBtn.ButMouseUp, AddressOf SelectAllBtn_Click
            selectAllBtn.Dispose()
            selectAllBtn = Nothing
        End If

        '*****************************************************************
        'Removes Sample List entries
        '*****************************************************************
        For i As Integer = 0 To numberOfButtons - 1
            If Not IsNothing(sampleGroupItems(i)) Then
                sampleGroupItems(i).CleanUp()
                sampleGroupItems(i) = Nothing
            End If
        Next

        '*****************************************************************
        'Disposes Scroller
        '*****************************************************************
        Helpers.SafeDispose(scroller)
        Helpers.SafeDispose(scrollHolder)
        Helpers.SafeDisposeList(sampleGroupItems)

        ' Header and menu buttons are kept while the page is only being refreshed.
        If cleanupMenuObjects Then
            Helpers.SafeDispose(headerPanel)
            Helpers.SafeDispose(but_help_new)
            Helpers.SafeDispose(but_user_new)
            Helpers.SafeDispose(but_bat_new)
            Helpers.SafeDispose(but_settings_new)
        End If
        Helpers.SafeDispose(groupListPanel)
    End Sub

    Public Class DynamicCheckBox
        Inherits CheckBox
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' The box is 80% of the height and centred vertically. Example: height 35 gives side
            ' 28 and top 17.5 - 14 = 3.5, stored as 4.
            Dim boxSide As Integer = Height * 0.8F
            Dim rect As New Rectangle(New Point(0, (Height * 0.5F) - (boxSide * 0.5F)), New Size(boxSide, boxSide))
            ControlPaint.DrawCheckBox(e.Graphics, rect, If(Checked, ButtonState.Checked, ButtonState.Normal))
            TextRenderer.DrawText(e.Graphics, Text, Font, Location, ForeColor,
                        BackColor)
        End Sub
    End Class

    Public Class RelationshipData
        Public m_groupName_in As String = ""
        ''' <summary>
        ''' "" and -1 mark an unset side.
        ''' </summary>
        Public m_groupIndex_in As Integer = -1
        Public m_groupColor_in As System.Drawing.Color
        Public m_groupName_out As String = ""
        Public m_groupIndex_out As Integer = -1
        Public m_groupColor_out As System.Drawing.Color

        Public Sub Populate(ByVal InGrpName As String, ByVal InGrpIndex As Integer, ByVal InGrpColor As Color, ByVal OutGrpName As String, ByVal OutGrpIndex As Integer, ByVal OutGrpColor As Color)
            m_groupName_in = InGrpName
            m_groupIndex_in = InGrpIndex
            m_groupColor_in = InGrpColor
            m_groupName_out = OutGrpName
            m_groupIndex_out = OutGrpIndex
            m_groupColor_out = OutGrpColor
        End Sub

        Public Sub PopulateIn(ByVal InGrpName As String, ByVal InGrpIndex As Integer, ByVal InGrpColor As Color)
            m_groupName_in = InGrpName
            m_groupIndex_in = InGrpIndex
            m_groupColor_in = InGrpColor
        End Sub

        Public Sub PopulateOut(ByVal OutGrpName As String, ByVal OutGrpIndex As Integer, ByVal OutGrpColor As Color)
            m_groupName_out = OutGrpName
            m_groupIndex_out = OutGrpIndex
            m_groupColor_out = OutGrpColor
        End Sub

        Public Function EntryIsComplete() As Boolean
            ' Color is a value type, so the IsNothing checks do not fail and completeness rests on
            ' names and indexes.
            If m_groupName_in <> "" And m_groupIndex_in <> -1 And Not IsNothing(m_groupColor_in) Then
                If m_groupName_out <> "" And m_groupIndex_out <> -1 And Not IsNothing(m_groupColor_out) Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' A row with only one side set is neither empty nor complete.
        ''' </summary>
        Public Function EntryIsEmpty() As Boolean
            If m_groupName_in = "" And m_groupIndex_in = -1 Then
                If m_groupName_out = "" And m_groupIndex_out = -1 Then
                    Return True
                End If
            End If
            Return False
        End Function

        Public Sub Clear()
            m_groupName_in = ""
            m_groupIndex_in = -1
            ' Nothing resets the colour to its default value.
            m_groupColor_in = Nothing
            m_groupName_out = ""
            m_groupIndex_out = -1
            m_groupColor_out = Nothing
        End Sub

        Sub New()

        End Sub
    End Class


End Class
