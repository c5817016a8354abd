'=========================================================================
' File            :EditorSettings.vb
' Purpose         :Common routines to settings Editors. Can be used in either Editor_Settings or Editor_Protocol
'                 
'=========================================================================
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database
Imports System.Linq
Imports daltaRa.PresentationLayer.vb


''' <summary>
''' Module-level state shared by every editor, so only one editor can be driven at a time. Init or
''' Init_Simple must run first to point it at the owner's controls.
''' </summary>
Module EditorSettings


#Disable Warning BC40008
#Region "Settings editor globals"
    Public Owner As Object = Nothing
    Public spacer As Integer = 0
    Public Settings As List(Of daltaRa.Database.DbSetting) = Nothing
    Public fwidth As Integer = 0
    Public fheight As Integer = 0
    Public fTop As Integer = 0
    Public fLeft As Integer = 0
    Public ListTop As Integer = 0
    Public listHeight As Integer = 0

    Public backPanel As pnl_SimplePanel
    Public scrollholder As pnl_SimplePanel
    Public pnlListscroll As pnl_SimplePanel
    Public butHeight As Integer = Page_Menus_New.sbheight + SysTools.sn(8)

    Public pnlHead As List(Of pnl_SimplePanel) = Nothing
    Public butFunc(2) As but_SimpleButton
    Public butEdit(1) As but_SimpleButton
    Public ButList As List(Of but_ListButton) = Nothing
    Public PnlList As List(Of pnl_SimplePanel)

    Public ListTopBut As Integer = 0
    Public ButHead As List(Of but_ListButton)
    Public but_Func(2) As ButtonProperties
    Public but_Edit(1) As ButtonProperties
    Public NumberOfSettingsButs As Integer = 0          'Total number of buttons
    Public NumberOfVisibleSettingsButs As Integer = 6   'Number of visible buttons
    Public ListUpArrow As but_IndentedRound
    Public ListDownArrow As but_IndentedRound
    Public but_exit As but_SimpleButton

#End Region

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths


    Private settingsDescriptionPanel As pnl_SimplePanel
    Private settingsDescriptionTextPanel As pnl_SimplePanel
    Private settingsMinValueTextPanel As pnl_SimplePanel
    Private settingsMaxValueTextPanel As pnl_SimplePanel
    Private settingsUnitsTextPanel As pnl_SimplePanel


#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

#Enable Warning BC40008

    ''' <summary>
    ''' Copies the owner's controls and layout values, resolved late-bound at run time. Only index 2
    ''' of the button arrays is taken from the owner.
    ''' </summary>
    Public Sub Init(ByVal _Owner As Object, _list As List(Of DbSetting))

        Owner = _Owner
        Settings = _list
        backPanel = Owner.backPanel
        scrollholder = Owner.ScrollHolder
        pnlListscroll = Owner.PnlListScroll
        ListUpArrow = Owner.ListupArrow
        ListDownArrow = Owner.ListDownArrow
        NumberOfSettingsButs = Owner.NumberOfSettingsButs
        NumberOfVisibleSettingsButs = Owner.NumberOfVisibleSettingsButs
        ListTopBut = Owner.ListTopBut
        butHeight = Owner.ButHeight
        ButList = Owner.ButList
        butFunc(2) = Owner.butFunc(2)
        but_Func(2) = Owner.But_Func(2)
        spacer = Owner.spacer
        fwidth = Owner.fwidth
        fheight = Owner.fheight
        fTop = Owner.ftop
        fLeft = Owner.fleft
        ListTop = Owner.listTop
        listHeight = Owner.listheight
        but_exit = Owner.but_exit

    End Sub


    ''' <summary>
    ''' A lighter Init for holder-based layouts, with no panels or arrows. pnlHead is taken only
    ''' when the owner has one.
    ''' </summary>
    Public Sub Init_Simple(ByVal _Owner As Object, _list As List(Of DbSetting))

        Owner = _Owner
        Settings = _list
        NumberOfSettingsButs = Owner.NumberOfSettingsButs
        NumberOfVisibleSettingsButs = Owner.NumberOfVisibleSettingsButs
        ListTopBut = Owner.ListTopBut
        butHeight = Owner.ButHeight
        ButList = Owner.ButList
        If Not IsNothing(Owner.pnlHead) Then
            pnlHead = Owner.pnlhead
        End If
        butFunc(2) = Owner.butFunc(2)
        but_Func(2) = Owner.But_Func(2)
        spacer = Owner.spacer
    End Sub

    ''' <summary>
    ''' Lays out the editor panel, list viewport, scroll panel, optional description column and
    ''' arrows. simple keeps the owner's visible row count and fills the panel height; withExitBut
    ''' reserves space for a Close button.
    ''' </summary>
    Public Sub DrawSettingsEditor(Optional ByVal simple As Boolean = False, Optional ByVal withExitBut As Boolean = False, Optional ByVal hide_Description_Panel As Boolean = False)

        Dim exitheight As Integer = 35
        Dim newHeight, libeight As Integer
        newHeight = fheight
        If withExitBut Then newHeight = newHeight - sn(exitheight)
        ' Assigning the Double quotient to an Integer rounds to nearest. A height of 600 with 70
        ' per row gives 8.57, stored as 9.
        libeight = newHeight / (butHeight + spacer)
        ' This only ever lowers the visible count, and never in simple mode.
        If libeight < NumberOfVisibleSettingsButs AndAlso Not simple Then NumberOfVisibleSettingsButs = libeight

        ' The editor panel is created once and reused on later calls.
        If IsNothing(Owner.pnlSettingsEditor) Then
            Owner.pnlSettingsEditor = New pnl_SimplePanel
            With Owner.pnlSettingsEditor
                .Visible = True
                .Parent = Owner
                .BringToFront()
            End With
            Set_SimplePanel_New(Owner.pnlSettingsEditor)

            With Owner.pnlSettingsEditor
                .ColorFillSolid = Skin.Panels.PanelColor
                .BorderFillBlend = Skin.Panels.PanelBorderBlendLight
                .Corners.All = Skin.Panels.PanelCornerRadius
                .Top = fTop
                .Left = fLeft
                .Width = fwidth
                .Height = listHeight
                .Font = Font("Calibri", sn(14), FontStyle.Regular)
                .ForeColor = Color.AliceBlue
                .TextAlign = ContentAlignment.TopCenter
                .Text = "Settings Editor"
                .backcolor = Skin.LightGray
            End With
        End If
        If IsNothing(Owner.BackPanel) Then
            backPanel = New pnl_SimplePanel
        End If

        With backPanel
            .Parent = Owner.pnlSettingsEditor
        End With
        Set_SimplePanel_New(backPanel)

        With backPanel
            .Corners.All = sn(12)
            .ColorFillSolid = Color.Transparent
            .BorderColor = Skin.MidGray
            .BorderWidth = 1
            .BorderShow = 0
            .Top = ListTop
            .Left = sn(10)
            ' The 70 px right margin holds the arrows, which are placed just right of backPanel.
            .Width = Owner.pnlSettingsEditor.Width - .Left - 70

            If Not simple Then
                ' n rows with a spacer between them and none after the last: 6 rows of 60 with
                ' spacer 5 give 385.
                .Height = NumberOfVisibleSettingsButs * (butHeight + spacer) - spacer
            Else
                .Height = Owner.pnlSettingsEditor.height - .top * 2
            End If
        End With

        If IsNothing(Owner.scrollHolder) Then
            scrollholder = New pnl_SimplePanel
        End If
        With scrollholder
            .Parent = backPanel
        End With

        Set_SimplePanel_New(scrollholder)
        With scrollholder
            .Corners.All = sn(10)
            .ColorFillSolid = Color.Transparent
            .BorderWidth = 0
            .BorderShow = False
            .Top = sn(5)
            .Left = sn(8)
            ' The list takes 75% of backPanel and the description panel the remaining 25%. IIf
            ' evaluates both widths either way.
            .Width = IIf(hide_Description_Panel, backPanel.Width * 0.999 - .Left * 2, backPanel.Width * 0.75 - .Left * 2)

            If Not simple Then
                .Height = NumberOfVisibleSettingsButs * (butHeight + spacer) - sn(2)
            Else
                .Height = (backPanel.Height - .top * 2)
                ' Rounds the row height so the holder is an exact multiple of rows. 400 / 6 rounds
                ' to 67, making the holder 402, which is then centred in backPanel.
                Dim buttheight As Integer = .Height / NumberOfVisibleSettingsButs
                .Height = buttheight * NumberOfVisibleSettingsButs
                .Top = (backPanel.Height / 2 - .Height / 2)
            End If
        End With

        If IsNothing(Owner.pnlListScroll) Then
            pnlListscroll = New pnl_SimplePanel
        End If
        With pnlListscroll
            .Parent = scrollholder
        End With

        Set_SimplePanel_New(pnlListscroll)
        With pnlListscroll
            .ColorFillSolid = Color.Transparent
            .Corners.All = sn(0)
            .BorderWidth = 0
            .BorderShow = False
            .Top = 0
            .Left = 0
            .Name = "Scrolling Panel"
            ' pnlListscroll is as tall as its content and slides inside scrollholder. Its height
            ' is set by the draw routines, not here.
            .Width = scrollholder.Width - .Left * 2
            .BringToFront()
            .AuthTask = Common.EnumPermission.NoSecurity
            AddHandler .GestureMove, AddressOf ScrollGesture
            AddHandler .GestureStop, AddressOf Scrollreleased
        End With


        ' When the description panel is hidden these fields are not created. Clear_Description
        ' tolerates that; ShowSettingDescription does not.
        If Not hide_Description_Panel Then
            'Create optional description Panel

            settingsDescriptionPanel = New pnl_SimplePanel
            With settingsDescriptionPanel
                .Parent = backPanel
            End With
            Set_SimplePanel_New(settingsDescriptionPanel)
            With settingsDescriptionPanel
                .Corners.All = sn(10)
                .BorderShow = True
                .Top = sn(5)
                .Left = scrollholder.Width + sn(10)
                .Width = backPanel.Width * 0.25
                .Height = scrollholder.Height
                .Corners.All = sn(10)
                .ColorFillSolid = Color.Transparent
                .BorderColor = Color.White
                .BorderWidth = sn(1)
                .Font = Font("Arial", sn(11), FontStyle.Bold)
                .ForeColor = Color.Yellow
                .TextAlign = ContentAlignment.TopLeft
                .TextMargin = New Padding(sn(5), butHeight - sn(30), 0, 0)
                .Text = "Description"
                .BringToFront()

            End With

            settingsDescriptionTextPanel = New pnl_SimplePanel
            With settingsDescriptionTextPanel
                .Parent = settingsDescriptionPanel
            End With
            Set_SimplePanel_New(settingsDescriptionTextPanel)
            With settingsDescriptionTextPanel
                .Corners.All = sn(10)
                .BorderShow = True
                .Top = sn(40)
                .Left = sn(10)
                .Width = settingsDescriptionPanel.Width - .Left * 2
                .Height = sn(250)
                .Corners.All = sn(10)
                .ColorFillSolid = Color.FromArgb(60, 60, 60)
                .BorderColor = Color.White
                .BorderWidth = sn(1)
                .Font = Font("Arial", sn(10), FontStyle.Regular)
                .ForeColor = Color.Gray
                .TextAlign = ContentAlignment.TopLeft
                .TextMargin = New Padding(sn(5), sn(5), 0, 0)
                .Text = "Select a setting to show description"
                .BringToFront()
            End With

            settingsUnitsTextPanel = New pnl_SimplePanel
            With settingsUnitsTextPanel
                .Parent = settingsDescriptionPanel
            End With
            Set_SimplePanel_New(settingsUnitsTextPanel)
            With settingsUnitsTextPanel
                .Corners.All = sn(10)
                .BorderShow = True
                .Top = (settingsDescriptionTextPanel.Top + settingsDescriptionTextPanel.Height + sn(5))
                .Left = sn(10)
                .Width = settingsDescriptionPanel.Width - .Left * 2
                .Height = sn(30)
                .Corners.All = sn(10)
                .ColorFillSolid = Color.FromArgb(60, 60, 60)
                .BorderColor = Color.White
                .BorderWidth = sn(1)
                .Font = Font("Arial", sn(10), FontStyle.Bold)
                .ForeColor = Color.Gray
                .TextAlign = ContentAlignment.MiddleLeft
                .TextMargin = New Padding(sn(5), 0, 0, 0)
                .Text = "Units: "
                .BringToFront()
                .Visible = False
            End With

            settingsMinValueTextPanel = New pnl_SimplePanel
            With settingsMinValueTextPanel
                .Parent = settingsDescriptionPanel
            End With
            Set_SimplePanel_New(settingsMinValueTextPanel)
            With settingsMinValueTextPanel
                .Corners.All = sn(10)
                .BorderShow = True
                .Top = (settingsUnitsTextPanel.Top + settingsUnitsTextPanel.Height + sn(5))
                .Left = sn(10)
                .Width = settingsDescriptionPanel.Width - .Left * 2
                .Height = sn(30)
                .Corners.All = sn(10)
                .ColorFillSolid = Color.FromArgb(60, 60, 60)
                .BorderColor = Color.White
                .BorderWidth = sn(1)
                .Font = Font("Arial", sn(10), FontStyle.Bold)
                .ForeColor = Color.Gray
                .TextAlign = ContentAlignment.MiddleLeft
                .TextMargin = New Padding(sn(5), 0, 0, 0)
                .Text = "Min: "
                .BringToFront()
                .Visible = False
            End With

            settingsMaxValueTextPanel = New pnl_SimplePanel
            With settingsMaxValueTextPanel
                .Parent = settingsDescriptionPanel
            End With
            Set_SimplePanel_New(settingsMaxValueTextPanel)
            With settingsMaxValueTextPanel
                .Corners.All = sn(10)
                .BorderShow = True
                .Top = (settingsMinValueTextPanel.Top + settingsMinValueTextPanel.Height + sn(5))
                .Left = sn(10)
                .Width = settingsDescriptionPanel.Width - .Left * 2
                .Height = sn(30)
                .Corners.All = sn(10)
                .ColorFillSolid = Color.FromArgb(60, 60, 60)
                .BorderColor = Color.White
                .BorderWidth = sn(1)
                .Font = Font("Arial", sn(10), FontStyle.Bold)
                .ForeColor = Color.Gray
                .TextAlign = ContentAlignment.MiddleLeft
                .TextMargin = New Padding(sn(5), 0, 0, 0)
                .Text = "Max: "
                .Visible = False
                .BringToFront()
            End With
        End If
        If IsNothing(Owner.ListUpArrow) Then
            ListUpArrow = New but_IndentedRound
        End If
        With ListUpArrow
            .Parent = Owner.pnlSettingsEditor
            Set_ArrowButton_New(ListUpArrow, ButtonDirection.Up)
            .Tag = "List"
            .Enabled = False
            ' Top uses the height left by Set_ArrowButton_New, since Height is only set two lines
            ' below.
            .Top = scrollholder.Top + (scrollholder.Height / 2) - .Height - sn(20)
            .Width = sn(36)
            .Height = sn(48)
            .Left = backPanel.Left + backPanel.Width + sn(10)
            .AuthTask = Common.EnumPermission.NoSecurity
            AddHandler ListUpArrow.ButCLick, AddressOf UPListArrow_Click
            .BringToFront()
        End With

        If IsNothing(Owner.ListDownArrow) Then
            ListDownArrow = New but_IndentedRound
        End If
        With ListDownArrow
            .Parent = Owner.pnlSettingsEditor
            Set_ArrowButton_New(ListDownArrow, ButtonDirection.Down)
            .Enabled = False
            .Tag = "List"
            .Width = sn(36)
            .Height = sn(48)
            .Left = backPanel.Left + backPanel.Width + sn(10)
            .Top = scrollholder.Top + (scrollholder.Height / 2) + sn(20)
            .AuthTask = Common.EnumPermission.NoSecurity
            AddHandler ListDownArrow.ButCLick, AddressOf DWNListArrow_Click
            .BringToFront()
        End With

        If Not simple Then
            ' Recomputes backPanel so the margin below the list equals scrollholder.Top above it.
            backPanel.Height = scrollholder.Top + scrollholder.Height + scrollholder.Top
            If withExitBut Then
                but_exit = New but_SimpleButton
                With but_exit
                    .Parent = Owner.pnlSettingsEditor
                    Set_FunctionButton_New(but_exit)
                    .Top = backPanel.Top + backPanel.Height + sn(5)
                    .Height = sn(exitheight)
                    .Width = sn(100)
                    .Left = backPanel.Left + backPanel.Width - but_exit.Width
                    .Text = "Close"
                    .Name = "EXIT BUT"
                    .AuthTask = Common.EnumPermission.NoSecurity
                    AddHandler .ButCLick, AddressOf CloseForm
                End With
                Owner.pnlSettingsEditor.Height = but_exit.Top + but_exit.Height + sn(5)
            Else
                Owner.pnlSettingsEditor.Height = backPanel.Top + backPanel.Height + sn(20)
            End If
            ' The owner is sized so its margin below the editor matches the editor's top offset.
            Owner.height = Owner.pnlSettingsEditor.Height + Owner.pnlSettingsEditor.top * 2
        End If
    End Sub

    ''' <summary>
    ''' One Yes/No row per permission with a non-empty EditType. Row index, ButList index and
    ''' ButFuncAll index must stay equal, since ButFuncAll(index) is read right after the strip is
    ''' built.
    ''' </summary>
    Public Sub DrawPermissionListButtons()

        Dim index As Integer = -1
        Dim ypos As Integer = 0
        Dim butSplit() As String
        Dim ButFuncAll As New List(Of List(Of but_SimpleButton))

        For Each setting As DbSetting In Settings

            If setting.EditType = "" Then
                Continue For
            End If
            butSplit = Split(setting.EditType, ":")
            index = index + 1
            DrawButton(index, ypos, setting, Common.EnumPermission.ActivateCalibration)
            ' Rows here are stacked with no spacer between them.
            ypos = ypos + ButList(index).Height
            NumberOfSettingsButs = NumberOfSettingsButs + 1
            pnlListscroll.Height = ypos + butHeight
            ' This overwrites the Tag set in DrawButton. ShowPermissionDescription reads it back
            ' as the PermissionID.
            ButList(index).Tag = setting.SettingID
            but_Func(0) = New ButtonProperties(50, True, "Yes", ButtonProperties.eHLStyle.Normal, EnumPermission.ActivateCalibration)
            but_Func(1) = New ButtonProperties(50, True, "No", ButtonProperties.eHLStyle.Normal, EnumPermission.ActivateCalibration)
            With ButList(index).Padding
                CreateMenuStripArray_new(ButList(index), _
                                         but_Func, _
                                         ButFuncAll, _
                                         MeasureType.Percentage, _
                                         index, _
                                         0, _
                                         1, _
                                         ButList(index).Width - sn(124) - .Right, _
                                         .Top + sn(4), _
                                         sn(120), _
                                         ButList(index).Height - .Top - sn(4))
            End With

            'Now add the click event to function buttons and add to the form
            For m As Integer = 0 To 1
                ButFuncAll(index)(m).AuthTask = EnumPermission.ActivateCalibration
                AddHandler ButFuncAll(index)(m).ButCLick, AddressOf Owner.ButBool_Click
                ' Unlike the BOOL rows in DrawSettingsButtons_2, these buttons carry the whole
                ' DbSetting in Tag.
                ButFuncAll(index)(m).Tag = setting
                ButFuncAll(index)(m).HLStyle = but_SimpleButton.eHLStyle.List
                ButList(index).Controls.Add(ButFuncAll(index)(m))
            Next
            AddHandler ButList(index).ButMouseUp, AddressOf ShowPermissionDescription

        Next
    End Sub

    ''' <summary>
    ''' Header row for the ButList grouping. Text is the fold arrow, AuxText the category name, Tag
    ''' its own ButList index and TagEx the full category that ExpandSettings matches on.
    ''' </summary>
    Private Sub DrawHeaderButton(ByVal index As Integer, ByVal ypos As Integer, ByVal setting As DbSetting)
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

        ButList.Add(New but_ListButton)
        With ButList(index)
            .Parent = pnlListscroll
            .Height = butHeight
            .Top = ypos
            .Left = sn(10)
            .Width = pnlListscroll.Width - .Left * 2
            Set_SysSettingsButton_New(ButList(index))
            .Font = Font("Calibri", sn(12), FontStyle.Regular)
            .ForeColor = Color.LightYellow
            .TextAlign = ContentAlignment.BottomLeft
            .AuxTextAlign = ContentAlignment.BottomLeft
            .AuxSpacePercent = 92
            .AuxFont = Font("Segoe UI Symbol", sn(12), FontStyle.Bold)
            .AuxForeColor = Color.Yellow
            .Text = "▼"
            ' Shows only field 1 of a "prefix:name" category; the full string stays in TagEx for
            ' matching.
            If setting.Category.Contains(":") Then
                .AuxText = SysTools.GetSplit(1, setting.Category, ":")
            Else
                .AuxText = setting.Category
            End If
            .ColorFillSolid = Color.Transparent
            .BorderShow = False
            .BorderWidth = 0
            .TagEx = setting.Category
            .Tag = index
            .Enabled = True
            .Visible = True
            .HLStyle = but_ListButton.eHLStyle.None
            .AuthTask = Common.EnumPermission.NoSecurity
            AddHandler .GestureMove, AddressOf ScrollGesture
            AddHandler .GestureStop, AddressOf Scrollreleased
            AddHandler ButList(index).ButMouseUp, AddressOf ExpandSettings
        End With

    End Sub


    ''' <summary>
    ''' Toggles the rows that follow a header row in ButList and share its TagEx. "▶" means open
    ''' (rows get hidden here) and "▼" means closed (rows get shown). Rows after the header must
    ''' therefore be in the same order as on screen.
    ''' </summary>
    Public Sub ExpandSettings(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

        Dim ypos As Integer

        ypos = sender.Top + sender.Height + spacer
        If sender.Text = "▶" Then
            ' The loop runs to the end of ButList, so visible rows of later categories are also
            ' moved up or down to close or fill the gap.
            For i As Integer = sender.Tag + 1 To ButList.Count - 1
                If ButList(i).TagEx = sender.TagEx Then
                    ' Collapsed rows get zero height as well as being hidden, so they take no
                    ' space in the restack.
                    ButList(i).Height = 0
                    ButList(i).Visible = False
                Else
                    If ButList(i).Visible Then
                        ButList(i).Top = ypos
                        ypos = ButList(i).Top + ButList(i).Height + spacer
                    End If
                End If
            Next
            sender.Text = "▼"
        ElseIf sender.Text = "▼" Then
            For i As Integer = sender.Tag + 1 To ButList.Count - 1
                If ButList(i).TagEx = sender.TagEx Then
                    ButList(i).Height = butHeight
                    ButList(i).Visible = True
                    ButList(i).Top = ypos
                    ypos = ButList(i).Top + ButList(i).Height + spacer
                Else
                    If ButList(i).Visible Then
                        ButList(i).Top = ypos
                        ypos = ButList(i).Top + ButList(i).Height + spacer
                    End If
                End If

            Next
            sender.Text = "▶"
        End If

    End Sub

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Creates a row only when index is past the end of ButList; an existing row is left as it is
    ''' and ypos is ignored. Row height is the viewport split evenly into the visible count.
    ''' </summary>
    Private Sub DrawButton(ByVal index As Integer, ByVal ypos As Integer, ByVal setting As DbSetting, _
       ByVal permission As EnumPermission)

        If IsNothing(ButList) OrElse index > ButList.Count - 1 Then

            ButList.Add(New but_ListButton)
            With ButList(index)
                .Parent = pnlListscroll
                .Height = scrollholder.Height / NumberOfVisibleSettingsButs
                .Top = ypos
                .Left = sn(10)
                .Width = pnlListscroll.Width - .Left * 2
                Set_SysSettingsButton_New(ButList(index))
                .Padding = New Padding(0, sn(2), 0, sn(2))
                .Text = setting.Name
                .Tag = setting.SettingID
                .TagEx = index
                .Enabled = True
                .Visible = True
                .HLStyle = but_ListButton.eHLStyle.None
                ' The percentage of width left after the text plus a 20 margin. A 500 wide row
                ' with 180 of text gives (500 - 200) / 500 * 100 = 60.
                .AuxSpacePercent = ((.Width - (GetTextWidth(ButList(index).Text, _
                                                          ButList(index), ButList(index).Font) + _
                                             sn(20))) / .Width) * 100
                .Visible = True
                .AuthTask = permission
                AddHandler ButList(index).GestureMove, AddressOf ScrollGesture
                AddHandler ButList(index).GestureStop, AddressOf Scrollreleased
            End With
        End If
    End Sub

    ''' <summary>
    ''' True only for the "FullScreen" setting. The AppGlobals flag, when set, skips the
    ''' SystemSettings check.
    ''' </summary>
    Public Function FullScreenNotAvailable(setting As Database.DbSetting) As Boolean

        Dim NotAvailable As Boolean = False
        If setting.SettingID = "FullScreen" Then
            If AppGlobals.fullScreenNotAvailable Then
                NotAvailable = True
            Else
                'May also be invocated through a global setting
                NotAvailable = SystemSettings.cannotDoFullScreen()
            End If
        End If
        Return NotAvailable
    End Function

    ''' <summary>
    ''' Rebuilds ButList and PnlList from Settings. With no holder, rows go into collapsible
    ''' category panels; with a holder, they are stacked flat in it, with SPACE and HEAD entries
    ''' used for layout.
    ''' </summary>
    Public Sub DrawSettingsButtons_2(ByVal withCategories As Boolean, Optional ByVal permission As EnumPermission = EnumPermission.NONE, Optional ByVal holder As Object = Nothing)
        'To draw the buttons to the screen depending on data type
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

        Dim index As Integer = -1
        Dim index_2 As Integer = -1
        Dim ypos As Integer = 0
        Dim butSplit() As String
        Dim catIndex As Integer = -1
        Dim previous As String = ""

        If withCategories Then
            ' Sorting brings each category together so the change test below draws one header per
            ' category.
            Settings = Settings.OrderBy(Function(x) x.Category).ToList
        End If

        Dim settingCount = 0
        Dim msbcount As Integer = 0
        Dim imposeQual2 As Boolean = ActiveSession.User.Username = "daltaRaSupport" Or _
                   ActiveSession.User.Username = "DefaultUser"

        Dim Category As String

        PnlList = New List(Of pnl_SimplePanel)
        ButList = New List(Of but_ListButton)


        For Each setting As DbSetting In Settings

            ' Advanced settings are left out entirely for users without that permission, and are
            ' not counted.
            If setting.AdvancedSetting AndAlso Not Authority.IsAuthorised(EnumPermission.AdvancedSettings) Then Continue For

            If setting.Category.Contains(":") Then
                category = SysTools.GetSplit(1, setting.Category, ":")
            Else
                category = setting.Category
            End If
            ' Continue For skips only the settings of this category. Settings that sort after it
            ' are still drawn, and the arrow update at the end still runs.
            If category = "User Accounts / 21 CFR Part 11" Then
                If Not Data.Authority.IsAuthorised(EnumPermission.EditUserAccounts) Then
                    Continue For
                End If
            End If

            butSplit = Split(setting.EditType, ":")

            'Fix up for ** in IQ

            If butSplit.Count > 1 Then
                ' ':' separates fields in EditType, so '~' stands in for a colon inside the second
                ' field. "TEXT:Ref~1" ends up showing "Ref:1".
                If butSplit(1).Contains("~") Then
                    butSplit(1) = butSplit(1).Replace("~", ":")
                End If

            End If

            If IsNothing(holder) Then

                If withCategories Then

                    ' A header is drawn whenever the full Category string changes. The OrderBy
                    ' above keeps each category contiguous, so each gets one panel. ypos restarts
                    ' below the header because rows are placed inside that panel.
                    If Not setting.Category = previous Then
                        catIndex = catIndex + 1
                        previous = setting.Category
                        DrawHeaderPanel(catIndex, msbcount, setting)
                        msbcount = msbcount + butHeight + spacer
                        ' The scroll panel is sized for all headers closed, plus one row of slack.
                        pnlListscroll.Height = msbcount + butHeight + spacer
                        settingCount = 0
                        ypos = butHeight + spacer
                    End If
                End If

                index_2 = index_2 + 1
                DrawButton_2(index_2, ypos, setting, permission, catIndex)
                ypos = ypos + butHeight + spacer
                settingCount = settingCount + 1
                ' PnlList(catIndex) is -1 here unless withCategories is True, so a call without a
                ' holder must ask for categories. Item(0) first held the category name (see
                ' DrawHeaderPanel) and from here on holds the running row count that
                ' ExpandSettings_2 reads.
                PnlList(catIndex)(0) = settingCount
                NumberOfSettingsButs = NumberOfSettingsButs + 1

            Else
                ' SPACE entries draw nothing and take no index; IntegerValue is the gap in pixels
                ' added before the next row.
                If SysTools.Unify(butSplit(0)) = "SPACE" Then
                    ypos = ypos + setting.IntegerValue
                    Continue For
                End If

                ' HEAD entries add to pnlHead, so the holder path needs pnlHead supplied by the
                ' owner through Init_Simple.
                If SysTools.Unify(butSplit(0)).StartsWith("HEAD") Then
                    index = index + 1
                    DrawHeader(index, ypos, setting, holder)
                    ypos = ypos + setting.IntegerValue + spacer
                    Continue For
                End If

                index_2 = index_2 + 1
                ' A holder is given here, so DrawButton_2 parents the row to the holder and
                ' ignores the category argument. The positional 1 lands in its permission
                ' parameter, and AuthTask is set again from permission just below.
                catIndex = 1
                DrawButton_2(index_2, ypos, setting, catIndex, 1, holder)
                ypos = ypos + butHeight + spacer
                holder.height = ypos + spacer
                settingCount = settingCount + 1
                NumberOfSettingsButs = NumberOfSettingsButs + 1
            End If
            ButList(index_2).AuthTask = permission
            Dim reexpress As String = SysTools.Unify(butSplit(0))

            'Override reexpress if fulscreen is set
            If FullScreenNotAvailable(setting) Then reexpress = "SPACE"
            Select Case reexpress
                Case "SPACE"
                ' butFunc is one shared pair, replaced for every BOOL row. After the loop it holds
                ' the last BOOL row's buttons only. The Tag here is the SettingID string, read by
                ' the owner's ButFunc_Click.
                Case "BOOL"
                    ButList(index_2).Tag = setting.SettingID
                    but_Func(0) = New ButtonProperties(50, True, "Yes", ButtonProperties.eHLStyle.Normal, permission)
                    but_Func(1) = New ButtonProperties(50, True, "No", ButtonProperties.eHLStyle.Normal, permission)
                    CreateMenuStrip_new(ButList(index_2), but_Func, butFunc, MeasureType.Percentage, 0, 1, ButList(index_2).Width - sn(124), sn(4), sn(120), ButList(index_2).Height - sn(4), True)
                    For i As Integer = 0 To 1
                        AddHandler butFunc(i).ButCLick, AddressOf Owner.ButFunc_Click
                        butFunc(i).Tag = setting.SettingID
                        butFunc(i).AuthTask = permission
                        butFunc(i).HLStyle = but_SimpleButton.eHLStyle.List
                        ButList(index_2).Controls.Add(butFunc(i))
                    Next
                    AddHandler ButList(index_2).ButMouseUp, AddressOf ShowSettingsDescription
                    If setting.BoolValue Then
                        butFunc(0).HLState = True
                        butFunc(1).HLState = False
                    Else
                        butFunc(0).HLState = False
                        butFunc(1).HLState = True
                    End If
                Case "EDIT"

                    ButList(index_2).Tag = setting.SettingID
                    ButList(index_2).AuxText = setting.Value.ToString

                    but_Edit(0) = New ButtonProperties(100, True, "Edit", ButtonProperties.eHLStyle.Normal, EnumPermission.OperatorSetup)
                    butEdit(0) = New but_SimpleButton

                    Dim ButWidth As Integer = 0
                    With butEdit(0)
                        ButList(index_2).Controls.Add(butEdit(0))
                        .Parent = ButList(index_2)

                        Dim stripwidth As Integer = sn(120)
                        Dim stripheight As Integer = ButList(index_2).Height - sn(4)
                        Dim stripbutpos As Declarations.StripButPos = StripButPos.SingleHorizontalBut
                        .Top = sn(4)
                        .Height = stripheight - .Top
                        Set_StripButton_New(butEdit(0), stripbutpos)
                        .HLStyle = but_Edit(0).mStyle
                        .Left = ButList(index_2).Width - sn(154)
                        ' Width scales the strip by mWidth/80. A 120 strip and mWidth 100 give
                        ' 150, and with Left at row width minus 154 the button ends 4 in from the
                        ' right edge.
                        .Width = stripwidth * (but_Edit(0).mWidth / 80)
                        .Text = Trim(but_Edit(0).mText)
                        .Tag = ButList(index_2).Tag
                        .Enabled = but_Edit(0).mEnabled
                        .AuthTask = but_Edit(0).mPermission
                        ButWidth = ButWidth + .Width
                        .Invalidate()
                    End With
                    Dim confirmstr As String = ""
                    ' Checked in the order IQ, PQ, OQ; an ID containing more than one of these
                    ' uses the first match. The same order is used in ShowSettingDescription.
                    If setting.SettingID.Contains("IQ") Then
                        confirmstr = "IQ_Confirmation"
                    ElseIf setting.SettingID.Contains("PQ") Then
                        confirmstr = "PQ_Confirmation"
                    ElseIf setting.SettingID.Contains("OQ") Then
                        confirmstr = "OQ_Confirmation"
                    End If

                    ' "View / Reconfirm" needs both a stored "1" and a signing event. A failed
                    ' lookup counts as no event.
                    If setting.Value = "1" Then
                        Dim Stamp As String
                        Try
                            Stamp = $"{ Electronicsignatures.SigningManager.GetLastEventFromFilteredEvents(confirmstr).timeStamp }"
                        Catch ex As Exception
                            Stamp = ""
                        End Try

                        If Stamp <> "" Then
                            butEdit(0).Text = "View / Reconfirm"
                        Else
                            butEdit(0).Text = "Confirm"
                        End If
                    Else
                        butEdit(0).Text = "Confirm"
                    End If

                    AddHandler butEdit(0).ButMouseUp, AddressOf Edit_Click
                    AddHandler ButList(index_2).ButMouseUp, AddressOf ShowSettingsDescription
                Case "STRING", "ALPHA"
                    ButList(index_2).Tag = setting.SettingID
                    ButList(index_2).AuxText = setting.Value.ToString
                    AddHandler ButList(index_2).ButMouseUp, AddressOf ShowSettingsDescription
                    ' Multicast handlers run in the order added. The description is shown, then
                    ' the owner's editor runs, then the description is cleared.
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Owner.AlphaEdit_Click
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Clear_Description
                Case "CONFIRM"
                    ButList(index_2).Tag = setting.SettingID
                    ButList(index_2).AuxText = setting.Value.ToString
                    AddHandler ButList(index_2).ButMouseUp, AddressOf ShowSettingsDescription
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Owner.ConfirmEdit_Click
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Clear_Description
                Case "NUM"
                    ButList(index_2).Tag = setting.SettingID
                    ButList(index_2).AuxText = setting.Value.ToString
                    AddHandler ButList(index_2).ButMouseUp, AddressOf ShowSettingsDescription
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Owner.NumericEdit_Click
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Clear_Description
                Case "NUMNEG"
                    ButList(index_2).Tag = setting.SettingID
                    ButList(index_2).AuxText = setting.Value.ToString
                    AddHandler ButList(index_2).ButMouseUp, AddressOf ShowSettingsDescription
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Owner.NumericNegEdit_Click
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Clear_Description
                Case "LIST"
                    ButList(index_2).Tag = setting.SettingID
                    ' Item(0) carries the choices from the second EditType field. A LIST or
                    ' REPLACE setting with no ':' part would fail on butSplit(1).
                    ButList(index_2).Item(0) = butSplit(1)
                    ButList(index_2).HLStyle = but_ListButton.eHLStyle.List
                    ButList(index_2).AuxText = setting.Value.ToString
                    AddHandler ButList(index_2).ButMouseUp, AddressOf ShowSettingsDescription
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Owner.ListEdit_Click
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Clear_Description
                Case "REPLACE"
                    ButList(index_2).Tag = setting.SettingID
                    ButList(index_2).Item(0) = butSplit(1)
                    ButList(index_2).HLStyle = but_ListButton.eHLStyle.List
                    ButList(index_2).AuxText = setting.Value.ToString
                    AddHandler ButList(index_2).ButMouseUp, AddressOf ShowSettingsDescription
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Owner.ListEdit_Click
                    AddHandler ButList(index_2).ButMouseUp, AddressOf Clear_Description
                Case "VIEW"
                    ButList(index_2).Tag = setting.SettingID
                    ButList(index_2).AuxText = setting.Value.ToString
                Case "TEXT"
                    ButList(index_2).Tag = setting.SettingID
                    ' TEXT rows show fixed text from EditType, not the stored value.
                    ButList(index_2).AuxText = butSplit(1)
                Case "READONLY"

                    ButList(index_2).Tag = setting.SettingID
                    ButList(index_2).AuxText = setting.Value.ToString
                    AddHandler ButList(index_2).ButMouseUp, AddressOf ShowSettingsDescription
            End Select
        Next
        ' Settings is cleared after drawing, so Init or Init_Simple must supply the list again
        ' before the next draw.
        Settings = Nothing

        If Not IsNothing(Owner) AndAlso Not IsNothing(ListUpArrow) AndAlso Not IsNothing(ListDownArrow) Then SetListArrows(ListTopBut, NumberOfVisibleSettingsButs, NumberOfSettingsButs)

    End Sub


    ''' <summary>
    ''' Opens the IQ/OQ/PQ confirmation dialog, but only when the Qualification_Checks setting is
    ''' on; otherwise it shows a message and does nothing.
    ''' </summary>
    Private Sub Edit_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)

        'Only perform the qualification check if the setting controlling the ability to perform confirmations is set.
        Dim qualitySetting As daltaRa.Database.DbSetting = Database.UofW.UofWork.Settings.GetSingle("Qualification_Checks")

        If Not qualitySetting.BoolValue Then

            Dim text = "To use this feature, the Setting: " & qualitySetting.Name & " needs to be active."
            Dim withokbut = "OK"

            Messages.ShowMsg(text, withokbut)

        Else

            'This form will enable the user to confirm or reconfirm the IQ, OQ or PQ. Could set the signing class here ?
            'Don't call the general confirmation editor - it's called from the If DO loop.

            sender.HLState = True

            Dim Editor As but_ListButton = sender.Parent
            ' Only called when the row is not highlighted. On a highlighted "edit" row,
            ' ShowSettingDescription would clear the description instead of showing it.
            If Not Editor.HLState Then ShowSettingsDescription(Editor, e)

            GlobalForms.qualificationCheck = New Editor_QualificationCheck

            ' Passes the default Editor_Settings form, not Owner.
            GlobalForms.qualificationCheck.Loadform_panel(Editor_Settings, sender.Tag, EnumPermission.NoSecurity)
            GlobalForms.qualificationCheck.ShowDialog()
            GlobalForms.qualificationCheck.Dispose()
            GlobalForms.qualificationCheck = Nothing
            'Need to check the setting to change the face of the edit button (view/re-Value)
            sender.HLState = False
            ' The button text is refreshed from the stored value after the dialog closes, since
            ' the dialog may have changed it.
            Dim setting As DbSetting = Database.UofW.UofWork.Settings.GetSingle(sender.Tag)
            If setting.Value = "1" Then
                sender.Text = "View / Reconfirm"
            Else
                sender.Text = "Confirm"
            End If
            Clear_Description(Editor, e)
        End If

    End Sub

    ''' <summary>
    ''' Resets the description column to its placeholder. The row highlight is cleared even when the
    ''' column does not exist.
    ''' </summary>
    Private Sub Clear_Description(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)

        If Not IsNothing(settingsDescriptionTextPanel) Then
            settingsDescriptionTextPanel.ForeColor = Color.Gray
            settingsMinValueTextPanel.ForeColor = Color.Gray
            settingsMaxValueTextPanel.ForeColor = Color.Gray
            settingsUnitsTextPanel.ForeColor = Color.Gray

            settingsDescriptionTextPanel.Text = "Select a setting to show description"
            settingsMinValueTextPanel.Text = "Min: "
            settingsMaxValueTextPanel.Text = "Max: "
            settingsUnitsTextPanel.Text = "Units: "
            settingsMinValueTextPanel.Visible = False
            settingsMaxValueTextPanel.Visible = False
            settingsUnitsTextPanel.Visible = False
        End If
        sender.HLState = False
    End Sub


    ''' <summary>
    ''' Adapts a permission into a BOOL-style DbSetting so the settings rows and description panel
    ''' can show it. Returns Nothing when the access level has no entry for the permission or the
    ''' permission is hidden.
    ''' </summary>
    Public Function MapPermissionToSetting(accessLevelID As Integer, _
    dbPermission As Database.Permissions.DbPermission) As DbSetting


        'This adapts permissions and maps them to DbSetting properties. THis is done to allow
        'controls in Page_Settingfor Protocol editor to be displayed in CMSSettings

        Dim lpermission As DbUserAccessLevelPermission = _
        SysData.UofW.UserAccessLevelPermissions.GetUserAccessLevelPermission(accessLevelID, dbPermission.PermissionID)

        If IsNothing(lpermission) OrElse Not dbPermission.Visible Then

            Return Nothing

        End If

        'Create a new Setting object from the DbPermission object to allow
        'the DbSEtting object to pass setting values to SEttings editor

        Dim tmpSetting As New DbSetting
        tmpSetting.SettingID = dbPermission.PermissionID
        tmpSetting.Name = dbPermission.PermissionName
        ' The permission value is carried in SingleValue, not Value.
        tmpSetting.SingleValue = CSng(lpermission.Value)
        tmpSetting.Description = dbPermission.PermissionDescription
        tmpSetting.EditType = "Bool"
        tmpSetting.Locked = lpermission.Locked

        Return tmpSetting

    End Function

    Private Sub ShowPermissionDescription(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)

        Dim dbPermission As Database.Permissions.DbPermission = _
        SysData.UofW.Permissions.GetPermission(sender.Tag.ToString)


        ' Always looks up access level 1. ShowSettingDescription needs a non-Nothing setting, so
        ' the permission must be visible and have a level-1 entry.
        Dim tmpsetting As DbSetting = MapPermissionToSetting(1, dbPermission)

        ShowSettingDescription(tmpsetting, sender, e)

    End Sub

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths


    ''' <summary>
    ''' If no stored setting matches the row's Tag, nothing is shown and the highlight is left
    ''' unchanged.
    ''' </summary>
    Private Sub ShowSettingsDescription(ByVal sender As but_ListButton, ByVal e As MouseEventArgs)

        Dim setting As DbSetting = SysData.UofW.Settings.GetSingle(sender.Tag.ToString)
        If IsNothing(setting) Then Exit Sub

        ShowSettingDescription(setting, sender, e)

    End Sub

    ''' <summary>
    ''' Fills the description side panel. This needs the panels created by DrawSettingsEditor
    ''' without hide_Description_Panel, because they are used here without a check.
    ''' </summary>
    Private Sub ShowSettingDescription(ByVal setting As DbSetting, sender As but_ListButton, ByVal e As MouseEventArgs)



#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

        ' Rows of these edit types toggle: selecting a highlighted one clears the description.
        ' Other types re-show it on every click. The comparison ignores case.
        Dim EditTypes As New List(Of String)
        EditTypes.Add("bool")
        EditTypes.Add("readonly")
        EditTypes.Add("edit")

        If EditTypes.Contains(setting.EditType.ToString.ToLower) And sender.HLState Then
            'If only select it twice
            Clear_Description(sender, e)
            Exit Sub
        End If

        ' Only one row stays highlighted across ButList.
        For Each butt In ButList
            If butt.HLState Then butt.HLState = False
        Next

        settingsDescriptionTextPanel.ForeColor = Color.White
        settingsMinValueTextPanel.ForeColor = Color.White
        settingsMaxValueTextPanel.ForeColor = Color.White
        settingsUnitsTextPanel.ForeColor = Color.White
        settingsDescriptionTextPanel.Text = $"{setting.Name}: " & vbCrLf & vbCrLf & $"{setting.Description}"
        settingsMinValueTextPanel.Text = $"Min: {setting.Low}"
        settingsMaxValueTextPanel.Text = $"Max: {setting.High}"
        settingsUnitsTextPanel.Text = $"Units: {setting.Units}"
        ' "N/A" or an empty limit hides that line rather than showing "Max: N/A".
        If setting.High = "N/A" OrElse setting.High = "" Then
            settingsMaxValueTextPanel.Visible = False
        Else
            settingsMaxValueTextPanel.Visible = True
        End If
        If setting.Low = "N/A" OrElse setting.Low = "" Then
            settingsMinValueTextPanel.Visible = False
        Else
            settingsMinValueTextPanel.Visible = True
        End If
        If setting.Units = "N/A" OrElse setting.Units = "" Then
            settingsUnitsTextPanel.Visible = False
        Else
            settingsUnitsTextPanel.Visible = True
        End If
        sender.HLState = True
        ' Add on the details for IQ / PQ / OQ confirmation time
        Dim confirmstr As String = ""
        If setting.SettingID.Contains("IQ") Then
            confirmstr = "IQ_Confirmation"
        ElseIf setting.SettingID.Contains("PQ") Then
            confirmstr = "PQ_Confirmation"
        ElseIf setting.SettingID.Contains("OQ") Then
            confirmstr = "OQ_Confirmation"
        End If
        If confirmstr <> "" Then
            If setting.Value = "1" Then
                Try

                    With settingsDescriptionTextPanel
                        .Text = .Text & vbCrLf & vbCrLf & $"Last confirmed on { Electronicsignatures.SigningManager.GetLastEventFromFilteredEvents(confirmstr).timeStamp }"
                    End With


                Catch ex As Exception
                    ' If the last confirmation event cannot be read, the stored value is reset to
                    ' "0" and saved. Merely showing a description can therefore write to the
                    ' settings store.
                    setting.Value = "0"
                    SysData.UofW.Settings.SaveChanges()

                    With settingsDescriptionTextPanel
                        .Text = .Text & vbCrLf & vbCrLf & "Has not been confirmed"
                    End With
                End Try
            Else
                With settingsDescriptionTextPanel
                    .Text = .Text & vbCrLf & vbCrLf & "Has not been confirmed"
                End With
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one collapsed category panel. It is butHeight tall and shows "►", so its member rows
    ''' stay hidden inside it until ExpandSettings_2 grows it. Item(0) starts as the category name
    ''' and is overwritten with the row count once the first row is drawn.
    ''' </summary>
    Private Sub DrawHeaderPanel(ByVal index As Integer, ByVal header_pos As Integer, ByVal setting As DbSetting)

        PnlList.Add(New pnl_SimplePanel)
        With PnlList(index)
            .Parent = pnlListscroll
            .Height = butHeight
            .Top = header_pos
            .Left = sn(5)
            .Width = pnlListscroll.Width - .Left * 2

            Set_SimplePanel_New(PnlList(index))
            .Style = pnl_SimplePanel.eStyle.Vars
            .ClickRectangle = New Rectangle(0, 0, .Width, .Height)
            .Font = Font("Arial", sn(12), FontStyle.Regular)
            .ForeColor = Color.LightYellow
            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(0, butHeight - sn(25), 0, 0)
            .AuxTextAlign = ContentAlignment.TopLeft
            .AuxTextMargin = New Padding(0, butHeight - sn(25), 0, 0)
            .AuxSpacePercent = 92
            .AuxFont = Font("Arial", sn(12), FontStyle.Bold)
            .AuxForeColor = Color.Yellow
            .Text = "►"
            If setting.Category.Contains(":") Then
                .AuxText = SysTools.GetSplit(1, setting.Category, ":")
            Else
                .AuxText = setting.Category
            End If
            .BorderFillBlend = New DaltaraControlClass(New Color() {Skin.LightGray, Skin.LightGray}, New Single() {0, 1})
            .BorderShow = True
            .BorderWidth = 1
            .Corners.All = sn(10)
            .Name = setting.Category
            .Item(0) = setting.Category
            .Tag = index
            .Enabled = True
            .Visible = True
            AddHandler .GestureMove, AddressOf ScrollGesture
            AddHandler .ButAreaClicked, AddressOf ExpandSettings_2
        End With

    End Sub

    ''' <summary>
    ''' A fixed header in a holder layout, IntegerValue pixels tall. holder defaults to the scroll
    ''' panel.
    ''' </summary>
    Private Sub DrawHeader(ByVal index As Integer, ByVal header_pos As Integer, ByVal setting As DbSetting, Optional ByVal holder As Object = Nothing)

        If IsNothing(holder) Then holder = pnlListscroll
        pnlHead.Add(New pnl_SimplePanel)
        With pnlHead(index)
            .Parent = holder
            .Height = setting.IntegerValue
            .Top = header_pos
            .Left = sn(10)
            .Width = holder.Width - .Left * 2
            Set_SimplePanel_New(pnlHead(index))
            .Style = pnl_SimplePanel.eStyle.Panel
            .Font = Font("Arial", sn(12), FontStyle.Regular)
            .ForeColor = Color.LightYellow
            .TextAlign = ContentAlignment.BottomLeft
            .TextMargin = New Padding(0, 0, 0, 0)
            .Text = setting.Name
            .Tag = index
            .Enabled = True
            .Visible = True
            AddHandler .GestureMove, AddressOf ScrollGesture
            AddHandler .ButAreaClicked, AddressOf ExpandSettings_2
        End With
    End Sub

    Private Sub DrawButtonPanel(ByVal index As Integer, ByVal header_pos As Integer)

        PnlList.Add(New pnl_SimplePanel)
        With PnlList(index)
            .Parent = pnlListscroll
            .Height = butHeight
            .Top = header_pos
            .Left = sn(5)
            .Width = pnlListscroll.Width - .Left * 2

            Set_SimplePanel_New(PnlList(index))
            .Tag = index
            .Enabled = True
            .Visible = True
            AddHandler .GestureMove, AddressOf ScrollGesture
            AddHandler .ButAreaClicked, AddressOf ExpandSettings_2
        End With

    End Sub


    ''' <summary>
    ''' Opens or closes a category panel and restacks every panel below it. "►" means closed and "▼"
    ''' means open, which is the reverse of the glyph pair used by ExpandSettings.
    ''' </summary>
    Public Sub ExpandSettings_2(ByVal sender As pnl_SimplePanel, ByVal e As MouseEventArgs)

        'First need to decide if we are expanding the Settings or tightening them.
        Dim ypos As Integer
        Dim index As Integer
        Dim numButs As Integer
        ypos = sender.Top + sender.Height + spacer
        index = sender.Tag
        numButs = PnlList(index).Item(0)

        If sender.Text = "▼" Then   'Close or tighten
            PnlList(index).Height = butHeight + spacer
            sender.Text = "►"
        ElseIf sender.Text = "►" Then   'Expand open
            ' The open height leaves room for the header row plus every member row. With butHeight
            ' 60, spacer 5 and 4 rows this is 65 * 5 = 325; closed, it is 65.
            PnlList(index).Height = (butHeight + spacer) * (numButs + 1)
            sender.Text = "▼"
        End If

        'Now need to reposition all the other panels so just update every panel underneath by adjusting its top
        For i As Integer = sender.Tag + 1 To PnlList.Count - 1
            ' This assumes PnlList is in top-to-bottom order, each panel placed spacer below the
            ' one before it.
            PnlList(i).Top = PnlList(i - 1).Top + PnlList(i - 1).Height + spacer
        Next

        pnlListscroll.Height = PnlList(PnlList.Count - 1).Top + PnlList(PnlList.Count - 1).Height + spacer
        ' This uses the same total of NumberOfSettingsButs + 1 as ScrollGesture, with no vertical
        ' movement, so the scroll position and arrows follow the new height.
        DoScrollGesture(sender, _
                     NumberOfSettingsButs + 1, _
                         NumberOfVisibleSettingsButs, pnlListscroll, scrollholder, ListUpArrow, ListDownArrow)

    End Sub


    ''' <summary>
    ''' The row goes into holder if given, else the category panel, else the scroll panel. ypos is
    ''' relative to that parent.
    ''' </summary>
    Public Sub DrawButton_2(ByVal index As Integer, ByVal ypos As Integer, ByVal setting As DbSetting, ByVal permission As EnumPermission, ByVal category As Integer, Optional ByVal holder As Object = Nothing)

        Dim Holder_2 As pnl_SimplePanel
        ' If the setting is not available change the text on the button
        Dim text As String = setting.Name
        ' AuxSpacePercent below is computed from this suffixed text.
        If FullScreenNotAvailable(setting) Then text += " (not available for this display)"

        If Not IsNothing(holder) Then
            Holder_2 = holder
        Else
            If category > -1 Then
                Holder_2 = PnlList(category)
            Else
                Holder_2 = pnlListscroll
            End If
        End If

        ButList.Add(New but_ListButton)
        With ButList(index)
            .Parent = Holder_2
            .Height = butHeight
            .Top = ypos
            .Left = sn(10)
            .Width = Holder_2.Width - .Left * 2
            Set_SysSettingsButton_New(ButList(index))
            .Text = text

            .Tag = setting.SettingID
            .TagEx = setting.Category
            .Enabled = True
            .Visible = True
            .HLStyle = but_ListButton.eHLStyle.None
            .AuxSpacePercent = ((.Width - (GetTextWidth(ButList(index).Text, _
                                                          ButList(index), ButList(index).Font) + _
                                             sn(20))) / .Width) * 100
            .Visible = True
            .HLColorClickSolid = Color.RoyalBlue
            AddHandler .GestureMove, AddressOf ScrollGesture

        End With

    End Sub

    ''' <summary>
    ''' Writes the audit entry and pushes common settings before the owner is closed and disposed.
    ''' </summary>
    Public Sub CloseForm(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim description As String = "Navigate"
        Dim title As String = "Settings"
        Dim eventType As String = EnumAuditEventLabel.Exited.ToString
        PresentationLayer.Models.AuditTrailsModel.ReportAction(description, title, eventType)
        SystemSettings.UpdateCommonSettings()
        Owner.close()
        Owner.Dispose()
    End Sub

    Public Sub ScrollGesture(ByVal sender As Object, XVal As Single, YVal As Single)
        DoScrollGesture(sender, NumberOfSettingsButs + 1, NumberOfVisibleSettingsButs, pnlListscroll, scrollholder, ListUpArrow, ListDownArrow, YVal)
    End Sub
    Private Sub Scrollreleased(ByVal sender As Object, ByVal e As MouseEventArgs)

        ' ListTopBut is only updated on gesture release; the arrow clicks below move the panel
        ' without changing it.
        ListTopBut = DoScrollReleasedList(ButList, pnlListscroll, NumberOfSettingsButs)
        SetListArrows(ListTopBut, NumberOfVisibleSettingsButs, NumberOfSettingsButs)
    End Sub
    ''' <summary>
    ''' Up is enabled when the top row is past 0. Down is enabled while the last visible index is
    ''' below the total: top 0, 6 visible, 10 rows gives 5 &lt; 10, so it is on. With the default
    ''' total of -1, down stays off.
    ''' </summary>
    Sub SetListArrows(ByVal topbut As Integer, ByVal NoOfVisibleButs As Integer, Optional ByVal Totalbuts As Integer = -1)

        If topbut > 0 Then
            ListUpArrow.Enabled = True
        Else
            ListUpArrow.Enabled = False
        End If

        If topbut + NoOfVisibleButs - 1 < Totalbuts Then
            ListDownArrow.Enabled = True
        Else
            ListDownArrow.Enabled = False
        End If

    End Sub

    Private Sub UPListArrow_Click(ByVal sender As Object, ByVal e As EventArgs)

        ' Snaps to the top once less than 1.3 rows remain above. With butHeight 60, a Top of -70
        ' snaps to 0, while -100 steps to -40.
        If (pnlListscroll.Top + butHeight * 1.3) >= 0 Then
            pnlListscroll.Top = 0
            ListUpArrow.Enabled = False
        Else
            pnlListscroll.Top = pnlListscroll.Top + butHeight
        End If
        ListDownArrow.Enabled = True

#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub

    Private Sub DWNListArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Snaps so the list bottom meets the viewport bottom once less than 1.3 rows remain below.
        ' With a 400 viewport and a 900 list, Top -420 steps to -480, then snaps to -500.
        If pnlListscroll.Height + pnlListscroll.Top - butHeight * 1.3 < scrollholder.Height Then
            'Reposition in to even number of buttons

            pnlListscroll.Top = -1 * (pnlListscroll.Height - scrollholder.Height)
            ListDownArrow.Enabled = False
        Else
            pnlListscroll.Top = pnlListscroll.Top - butHeight
        End If

        ListUpArrow.Enabled = True

    End Sub

End Module
