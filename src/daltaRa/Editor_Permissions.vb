Imports daltaRa.Common
Imports daltaRa.Common.Msg
Imports daltaRa.Common.SettingsDependencies
Imports TelroLix.Core
Imports daltaRa.Data
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Database
Imports daltaRa.Database.Permissions

''' <summary>
''' Lists visible access levels on the left and edits the open level's permissions on the right;
''' every permission write goes to the level held in DbUserAccessLevel.
''' </summary>
Public Class Editor_Permissions
    Implements Interfaces_VB.iFormDisplay_New

#Region "Declarations"

#Region "User Access Levels panel"
    Private pnlLevelsEditor As pnl_SimplePanel
    Private pnlLevelsScrollHolder As pnl_SimplePanel
    Private pnlLevelsScroll As pnl_SimplePanel

    Public LevelsDwnArrow As but_IndentedRound
    Public LevelsUpArrow As but_IndentedRound
    ''' <summary>
    ''' Scroll holder height and arrow limits are derived from this count.
    ''' </summary>
    Private NumberOfVisibleButtons As Integer = 7
#End Region

#Region "Permissions Configuration panel"
    Public pnlSettingsHolder As pnl_SimplePanel
    Public pnlSettingsHolderOverlay As pnl_SimplePanel

    Public pnlSettingsEditor As pnl_SimplePanel
    Public pnlSettingFunc As pnl_SimplePanel
    Public backPanel As pnl_SimplePanel
    Public scrollholder, pnlListscroll As pnl_SimplePanel
    Public ListDownArrow As but_IndentedRound
    Public NumberOfSettingsButs As Integer = 0
    Public NumberOfVisibleSettingsButs As Integer = 10
    Public ListUpArrow As but_IndentedRound

    Public ListTopBut As Integer = 0
    Public butHeight As Integer = Page_Menus_New.sbheight

    Public butLevels As New List(Of but_ListButton)
    Public butList As New List(Of but_ListButton)
    Public butFunc(2) As but_SimpleButton
    Public but_Func(2) As ButtonProperties
    Public but_exit As but_SimpleButton
    Public spacer As Integer = 0
    Public fwidth As Integer = 0
    Public fheight As Integer = 0
    Public fTop As Integer = 0
    Public fLeft As Integer = 0
    Public listTop As Integer = 0
    Public ListHeight As Integer = 0
    Public prevLevelBut As but_ListButton = Nothing

    Private Levels As New List(Of DbUserAccessLevel)


    Private pnlHeader As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
#End Region

    ' New static measurements for portrait UI
    Private lwidth As Integer = SysTools.sn(300)
    Private lheight As Integer = SysTools.sn(640)
    Private lTop As Integer = Skin.Background.FramePos_top + SysTools.sn(10) + Page_Menus_New.sbheight
    Private lLeft As Integer = Skin.Background.FramePos_left + SysTools.sn(90)
    ''' <summary>
    ''' A row's height includes the sn(7) spacing between buttons.
    ''' </summary>
    Private lbutHeight As Integer = SysTools.sn(46) + SysTools.sn(7)
    Private lspacer As Integer = SysTools.sn(7)

    ''' <summary>
    ''' The level whose permissions are being edited; it is set only by CreatePermissionList.
    ''' </summary>
    Private DbUserAccessLevel As DbUserAccessLevel

#End Region

#Region "Form Handling"

    Public Sub LoadForm()
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        ' The form is drawn fully transparent and hidden; the Load handler fades it in.
        Me.Opacity = 0.0
        Me.SendToBack()

        Header_New.SetSize_New(Me, False, True, True, True)
        Me.Visible = False

        DrawHeader_New("User Access Levels Editor//Permissions Configuration")


        ' The levels editor must be drawn before the permissions editor, which reads its size and
        ' moves its left edge. The list is filled last because it uses the scroll panel and the
        ' function button created here.
        DrawLevelsEditor(True)
        DrawPermissionsEditor()

        DisplayLevelsList()
    End Sub

#End Region

#Region "Draw Form"

    Private Sub DrawHeader_New(header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, pnlHeader, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader, header_Text)
    End Sub

    Private Sub DrawLevelsEditor(ByVal redrawLevelEditor As Boolean)
        listTop = SysTools.sn(25)

        If redrawLevelEditor Then
            If IsNothing(pnlLevelsEditor) Then
                pnlLevelsEditor = New pnl_SimplePanel
            End If
            With pnlLevelsEditor
                .Parent = Me 'Should be called by frmMain or pagedisplay before New instance is created that is calling to this function.
                Set_SimplePanel_New(pnlLevelsEditor)
                .Left = lLeft
                .Top = lTop
                .Width = lwidth + SysTools.sn(44)
                .Height = lheight

                .ColorFillSolid = Skin.Panels.PanelColor
                .Corners.All = Skin.Panels.PanelCornerRadius
                .Font = eFont.Font("Calibri", SysTools.sn(14), FontStyle.Regular)
                .ForeColor = Color.White
                .TextMargin = New Padding(0, SysTools.sn(3), 0, 0)

                .TextAlign = ContentAlignment.TopCenter
                .Text = "User Access Levels"

                .BringToFront()
            End With

        End If

        If IsNothing(pnlLevelsScrollHolder) Then
            pnlLevelsScrollHolder = New pnl_SimplePanel
        End If
        With pnlLevelsScrollHolder
            .Parent = pnlLevelsEditor
            Set_SimplePanel_New(pnlLevelsScrollHolder)
            .ColorFillSolid = Skin.Panels.PanelColor
            .Top = SysTools.sn(40)
            .Left = SysTools.sn(2)
            .Name = ""
            .Width = pnlLevelsEditor.Width - .Left - SysTools.sn(40)
            ' The scroll holder shows exactly NumberOfVisibleButtons rows; anything more has to be
            ' scrolled.
            .Height = NumberOfVisibleButtons * lbutHeight
        End With

        If IsNothing(pnlLevelsScroll) Then
            pnlLevelsScroll = New pnl_SimplePanel
        End If
        With pnlLevelsScroll
            .Parent = pnlLevelsScrollHolder
            Set_SimplePanel_New(pnlLevelsScroll)
            .BorderShow = False
            .Margin = New Padding(0)
            .Padding = New Padding(0)
            .ColorFillSolid = Skin.Panels.PanelColor
            .Top = 0
            .Left = 0
            .Name = "Scrolling Panel"
            .Width = pnlLevelsScrollHolder.Width - .Left
        End With

        ' Leaves sn(40) below the visible rows for the function strip.
        pnlLevelsEditor.Height = pnlLevelsScrollHolder.Top + pnlLevelsScrollHolder.Height + SysTools.sn(40)

        ' Centres the levels panel vertically in the frame; the top set at declaration is replaced
        ' here.
        pnlLevelsEditor.Top = Skin.Background.FramePos_top + (Skin.Background.FrameSize_Height / 2) - (pnlLevelsEditor.Height / 2)

        pnlSettingFunc = New pnl_SimplePanel
        With pnlSettingFunc
            .Parent = pnlLevelsEditor
            Set_SimplePanel_New(pnlSettingFunc)
            .Left = SysTools.sn(20)
            .Height = Page_Menus_New.sbheight * 0.8
            .Width = pnlLevelsScrollHolder.Width - 2 * .Left

            ' The function strip is placed at the bottom of the levels panel, sn(6) above its
            ' lower edge.
            .Top = pnlLevelsEditor.Height - .Height - SysTools.sn(6)
            .BackColor = Color.Transparent
        End With

        If Not IsNothing(LevelsUpArrow) Then LevelsUpArrow.Dispose()
        LevelsUpArrow = New but_IndentedRound
        With LevelsUpArrow
            .Parent = pnlLevelsEditor
            Set_ArrowButton_New(LevelsUpArrow, Declarations.ButtonDirection.Up)
            .Tag = "List"
            .Enabled = False
            .Width = SysTools.sn(36)
            .Height = SysTools.sn(36)
            .Left = pnlLevelsEditor.Width - SysTools.sn(5) - .Width
            ' The up and down arrows sit sn(20) above and below the midline of the scroll holder.
            .Top = pnlLevelsScrollHolder.Top + (pnlLevelsScrollHolder.Height / 2) - SysTools.sn(20) - .Height
            AddHandler .ButCLick, AddressOf UpListArrow_Click
        End With

        If Not IsNothing(LevelsDwnArrow) Then LevelsDwnArrow.Dispose()
        LevelsDwnArrow = New but_IndentedRound
        With LevelsDwnArrow
            .Parent = pnlLevelsEditor
            Set_ArrowButton_New(LevelsDwnArrow, Declarations.ButtonDirection.Down)
            .Enabled = False
            .Tag = "List"
            .Width = SysTools.sn(36)
            .Height = SysTools.sn(36)
            .Left = pnlLevelsEditor.Width - SysTools.sn(5) - .Width
            .Top = pnlLevelsScrollHolder.Top + (pnlLevelsScrollHolder.Height / 2) + SysTools.sn(20)
            AddHandler .ButCLick, AddressOf DownListArrow_Click
        End With

        ' The create button is built only on the first draw and only for users allowed to create
        ' levels.
        If redrawLevelEditor AndAlso Authority.IsAuthorised(EnumPermission.CreateUserAccessLevel) Then
            but_Func(EnumFuncButtons.NewLevel) = New ButtonProperties(100, True, "Create New User Access Level", "", ButtonProperties.eHLStyle.Normal, EnumPermission.CreateUserAccessLevel)
            FunctionButtons.CreateMenuStrip_new(pnlSettingFunc, but_Func, butFunc, Declarations.MeasureType.Percentage, 0, 0, 0, 0, 0, 0, False)
            AddHandler butFunc(EnumFuncButtons.NewLevel).ButMouseUp, AddressOf ButFunc_Click
            ' This tag selects the branch in ButFunc_Click; ResetLevelHighlight switches it
            ' between Create and Delete.
            butFunc(EnumFuncButtons.NewLevel).Tag = "Create"
        End If
    End Sub

    Public Sub ButFunc_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)
        ' Tags are compared in upper case; any other tag does nothing.
        Select Case CStr(sender.Tag).ToUpper
            Case "CREATE"
                Try

                    ' The column size is read from the type text: "nvarchar(100)" splits to
                    ' "100)", trims to "100", and minus one gives 99, the longest title the
                    ' keyboard accepts.
                    Dim userLevelTitleSize As Integer = Convert.ToInt32("nvarchar(100)".Split("(")(1).Trim(")") - 1)

                    KB_Alpha.Display(Me, Nothing, True, "Enter the new Access Level Title", "", Declarations.KB_Enter.AlphaEntry, "Enter", Nothing, userLevelTitleSize, False, False, ScrollBars.None, 14, 3)
                    KB_Alpha.ShowDialog(Me)
                    Helpers.BringHideHeaderFormToFrontIfLocked()
                    ' If the software locked while the keyboard was open, nothing is created.
                    If Helpers.SoftwareLocked(True) Then
                        Exit Sub
                    End If

                    ' An empty message means nothing was entered, so no level is created.
                    If Not dialogMessage = "" Then

                        ' This audit entry is written before the duplicate-title check, so a title
                        ' that is then rejected is still recorded.
                        Call AuditTrailsModel.ReportAction("Create Record", "", EnumAuditEventLabel.MEDIUM_CREATED_BY_MANAGER.ToString(), dialogMessage)
                        Dim lb As New but_ListButton
                        Dim datetime As New daltaRaDateTime
                        ' Levels(NewId) is the entry added below only while Levels holds exactly
                        ' one item per level button, as DisplayLevelsList leaves it.
                        Dim NewId As Int32 = butLevels.Count
                        Dim accessLevelId As Integer = 1
                        If daltaRa.Data.SysData.UofW.UserAccessLevels.ContainsAccessLevelTitle(dialogMessage) Then
                            Dim msg As String = "The Access Level Title already exists. Please enter a different Access Level Title."
                            FrmDialog.DisplayMessage(msg, "OK", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                            FrmDialog.ShowDialog()
                            Exit Sub
                        End If
                        ' Picks the lowest AccessLevelID with no stored level, starting at 1, so
                        ' gaps left by deleted levels are reused; with IDs 1, 2 and 4 stored, the
                        ' new level gets 3.
                        While (True)
                            Dim level = daltaRa.Data.SysData.UofW.UserAccessLevels.GetSingleByID(accessLevelId, False)
                            If IsNothing(level) Then ''check if id is already used
                                Exit While

                            Else
                                accessLevelId += 1
                            End If
                        End While

                        Levels.Add(New DbUserAccessLevel)
                        Levels(NewId).AccessLevelTitle = dialogMessage
                        Levels(NewId).AccessLevelID = accessLevelId
                        Levels(NewId).isUsed = False

                        '' make sure to set the correct id with db

                        SysData.UofW.UserAccessLevels.Add(Levels(NewId))
                        ' The level is saved before its permission rows are added, and those rows
                        ' take their AccessLevelID from it.
                        SysData.UofW.UserAccessLevels.SaveChanges()

                        ''create the access level permissions for the user access level.
                        Dim allPermissions = SysData.UofW.Permissions.GetAll().ToList()


                        ' Every permission gets one row for the new level, so later lookups by
                        ' level and permission ID find a row to toggle.
                        For Each permission In allPermissions

                            Dim userAccessLevelPermission = New DbUserAccessLevelPermission()

                            userAccessLevelPermission.AccessLevelID = Levels(NewId).AccessLevelID
                            userAccessLevelPermission.PermissionID = permission.PermissionID
                            SysData.UofW.UserAccessLevelPermissions.Add(userAccessLevelPermission)
                        Next

                        SysData.UofW.UserAccessLevelPermissions.SaveChanges()

                        Dim AccessLvlList As List(Of DbUserAccessLevel) = SysData.UofW.UserAccessLevels.GetAll().Where(Function(x) x.Visible = True).ToList()

                        ' Levels is rebuilt from the store so the local list and the buttons match
                        ' what was saved, including its order.
                        Levels.Clear()
                        Levels = Nothing
                        Levels = New List(Of DbUserAccessLevel)
                        For Each accessLvL As DbUserAccessLevel In AccessLvlList
                            Levels.Add(accessLvL)
                        Next

                        ' False leaves the outer panel and the create button as they are; the
                        ' scroll panels, arrows and function strip are set up again.
                        DrawLevelsEditor(False)
                        DisplayLevelsList(True)

                        If butLevels.Count >= ListTopBut + NumberOfVisibleButtons Then
                            '' scroll down to show the last button
                            Dim scrollOffset As Integer = butLevels(butLevels.Count - 1).Top - ((NumberOfVisibleButtons - 1) * butLevels(butLevels.Count - 1).Height)

                            SysTools.DoGestureStop_V(pnlLevelsScroll, scrollOffset)
                        End If

                    End If
                Catch ex As Exception
                    FrmDialog.DisplayMessage("The new Access Level could not be created: " & ex.Message, "OK", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
                    FrmDialog.ShowDialog()
                End Try
            Case "DELETE"
                ' The permissions panels are hidden first because the level they show is being
                ' removed.
                pnlSettingsHolderOverlay.Visible = False
                pnlSettingsHolder.Visible = False


                ' Delete is offered only while a level is open, so prevLevelBut holds the selected
                ' level here.
                Dim selectedlevelId As Integer = (CType(prevLevelBut.TagEx, DbUserAccessLevel)).AccessLevelID
                Dim userLevel As New DbUserAccessLevel
                userLevel = SysData.UofW.UserAccessLevels.GetSingleByID(selectedlevelId, False)
                SysData.UofW.UserAccessLevels.Delete(userLevel)

                SysData.UofW.UserAccessLevels.SaveChanges()

                Dim AccessLvlList As List(Of DbUserAccessLevel) = SysData.UofW.UserAccessLevels.GetAll().Where(Function(x) x.Visible = True).ToList()

                Levels.Clear()
                Levels = Nothing
                Levels = New List(Of DbUserAccessLevel)
                For Each accessLvL As DbUserAccessLevel In AccessLvlList
                    Levels.Add(accessLvL)
                Next
                DrawLevelsEditor(False)
                DisplayLevelsList(True)


                butFunc(EnumFuncButtons.NewLevel).Text = "Create New Access Level"
                butFunc(EnumFuncButtons.NewLevel).Tag = "Create"
                butFunc(EnumFuncButtons.NewLevel).Enabled = True

        End Select
    End Sub

    Public Sub DrawPermissionsEditor()
        '' Create values for positioning DWG strings
        Dim dwgTop As Integer = SysTools.sn(40)
        '' Set values for pnlsettingsHolder
        Dim pnlsettingsHolderWidth As Integer = SystemSettings.frmPageWidth * 0.68F
        Dim pnlsettingsHolderTop As Integer = pnlLevelsEditor.Top - dwgTop
        Dim pnlsettingsHolderHeight As Integer = pnlLevelsEditor.Height + dwgTop * 2
        '' Set left position of pnlLevelsEditor panel which also affects left of pnlsettingsHolder
        pnlLevelsEditor.Left = SystemSettings.frmPageWidth / 2 - (pnlLevelsEditor.Width - SysTools.sn(40) + pnlsettingsHolderWidth) / 2
        '' Set pnlsettingsHolder Left
        Dim pnlsettingsHolderLeft As Integer = pnlLevelsEditor.Left + pnlLevelsEditor.Width - SysTools.sn(40) - 1

        '' DRAW PERMISSIONS EDITOR

        '' Create '' Draw pnlsettingsHolder - holds a simpel panel for overlay, a panel for frontend accordion and panel for backend workings
        If IsNothing(pnlSettingsHolder) Then pnlSettingsHolder = New pnl_SimplePanel
        With pnlSettingsHolder
            .Visible = False
            .Parent = Me
            .BringToFront()
            Set_ListPanel_New(pnlSettingsHolder, Skin.Panels.PanelColor)
            .Corners.All = Skin.Panels.PanelCornerRadius
            ' The left corners are squared so the holder joins the levels panel without a gap.
            .Corners.UpperLeft = 0
            .Corners.LowerLeft = 0
            .Top = pnlsettingsHolderTop
            .Left = pnlsettingsHolderLeft
            .Width = pnlsettingsHolderWidth
            .Height = pnlsettingsHolderHeight
            .Font = eFont.Font("Calibri", SysTools.sn(12), FontStyle.Bold)
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(0, SysTools.sn(0), 0, 0)
        End With
        '' Create '' ...overlay simplepanel
        If IsNothing(pnlSettingsHolderOverlay) Then pnlSettingsHolderOverlay = New pnl_SimplePanel
        With pnlSettingsHolderOverlay
            .Visible = False
            .Parent = Me
            .SendToBack()
            Set_ListPanel_New(pnlSettingsHolderOverlay, Skin.Panels.PanelColor)
            .Corners.All = Skin.Panels.PanelCornerRadius
            .Corners.UpperRight = 0
            .Corners.LowerRight = 0
            .Top = pnlsettingsHolderTop
            .Width = SysTools.sn(25)
            ' The overlay sits just left of the holder with its right corners squared, covering
            ' the join while a level is open.
            .Left = pnlSettingsHolder.Left - .Width
            .Height = pnlsettingsHolderHeight
        End With
        '' Draw relevant panel for backend workings
        If IsNothing(pnlSettingsEditor) Then pnlSettingsEditor = New pnl_SimplePanel
        With pnlSettingsEditor
            .Visible = True
            .Parent = pnlSettingsHolder
            .BringToFront()
            Set_SimplePanel_New(pnlSettingsEditor)
            .Corners.All = Skin.Panels.PanelCornerRadius
            .ColorFillSolid = Skin.Tools.HLColor
            .Top = SysTools.sn(20)
            .Left = 0
            .Width = pnlSettingsHolder.Width - SysTools.sn(20)
            .Height = pnlSettingsHolder.Height - (.Top * 2)
            .Font = eFont.Font("Calibri", SysTools.sn(12), FontStyle.Bold)
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.TopCenter
            .TextMargin = New Padding(0)
            .Text = "Permissions Configuration"
        End With

        ''permission list created and returned by settings dictionary
        Dim setting As New DbSetting()
        Dim Permissions As New List(Of DbSetting)
        Dim allAccessLevels = SysData.UofW.UserAccessLevels.GetAll().ToList()

        ' Level ID 1 is used only to build the initial button list, and it must exist, because
        ' CreatePermissionList reads AccessLevelID from the fetched level without a null check.
        Permissions = Me.CreatePermissionList(1)
        EditorSettings.Init(Me, Permissions)
        EditorSettings.DrawSettingsEditor(True, False, False)
        EditorSettings.DrawPermissionListButtons()

    End Sub

    Private Function CreatePermissionList(level As Integer) As List(Of DbSetting)

        Dim Permissions As New List(Of DbSetting)

        ' Sets the level that every later SetPermissionValue and SavePermissionValue call reads
        ' and writes; it stays current until another level is opened.
        DbUserAccessLevel = SysData.UofW.UserAccessLevels.GetSingleByID(level, False)

        Dim allPermissions As List(Of DbPermission) = SysData.UofW.Permissions.GetAll().ToList()

        For Each permission In allPermissions
            Dim Setting As DbSetting = EditorSettings.MapPermissionToSetting(DbUserAccessLevel.AccessLevelID, permission)

            ' Permissions that do not map to a setting are left out of the editor.
            If IsNothing(Setting) Then
                Continue For
            Else
                Permissions.Add(Setting)
            End If
        Next

        Return Permissions
    End Function

    Private Function CheckIfused(p As DbUserAccessLevel) As Boolean

        Dim result As Boolean = False
        ' Predefined levels count as used, so they never get the delete option.
        If (DefaultUsersConstants.PredefinedLevelIDsNotToDelete.Contains(p.AccessLevelID)) Then
            Return True
        End If
        Dim Users As New List(Of DbUser)

        Users = SysData.UofW.UserRepository.GetAll().ToList()


        ' Any user assigned to the level makes it used; every user is fetched and scanned for each
        ' call.
        For Each use In Users
            If use.AccessLevelID = p.AccessLevelID Then
                result = True

                Return result
            End If
        Next

        Return result

    End Function

    Private Sub DisplayLevelsList(Optional updateOnly As Boolean = False)
        If Not updateOnly Then
            Levels = SysData.UofW.UserAccessLevels.GetAll().Where(Function(x) x.Visible = True).ToList()
        End If
        ' When updateOnly is set, the list already held is kept, so hidden levels are dropped here
        ' as well.
        Levels.RemoveAll(Function(x) x.Visible = False)
        pnlLevelsScroll.Visible = False
        CreateLevelButs(Levels.Count)

        ' Each rebuild starts scrolled to the top.
        pnlLevelsScroll.Top = 0
        pnlLevelsScroll.Visible = True
        SetListArrows(ListTopBut)
    End Sub

    Private Sub ClearButtonList()
        For cnt As Integer = 0 To butLevels.Count - 1
            butLevels(cnt).Parent = Nothing

        Next
        butLevels.Clear()

    End Sub
    Private Sub CreateLevelButs(ByVal NoOfButs As Integer)
        Dim locked As Boolean = 0

        ' Every rebuild detaches and discards all level buttons, so each one is created and styled
        ' again.
        ClearButtonList()

        'create or update all user levels evaluate if any are locked
        For x As Integer = 0 To NoOfButs - 1

            ' Used state is refreshed from the users table for every level on every rebuild.
            Levels(x).isUsed = CheckIfused(Levels(x))

            DrawButLevel(x, Levels(x), locked)
        Next
    End Sub

    Private Sub DrawButLevel(ByVal index As Integer, ByVal level As DbUserAccessLevel, ByVal locked As Boolean)
        If index > butLevels.Count - 1 Then
            butLevels.Add(New but_ListButton)
        End If
        If butLevels(index).Name <> "ButList" Then

            With butLevels(index)
                .Parent = pnlLevelsScroll
                .Height = lbutHeight
                Set_ListButton_New(butLevels(index), but_ListButton.eStyle.Task)

                .BorderWidth = SysTools.sn(1)
                .TextMargin = New Padding(0, SysTools.sn(5), 0, 0)
                .Padding = New Padding(0, lspacer / 2, SysTools.sn(20), lspacer / 2)
                .Margin = New Padding(SysTools.sn(2), SystemSettings.TaskSpacing / 2, SysTools.sn(5), SystemSettings.TaskSpacing / 2)
                .Name = "ButList"
                .AuxSpacePercent = 50.0F
                .AuxFont = eFont.Font("Calibri", SysTools.sn(9), FontStyle.Regular)

                .Visible = True
                .BringToFront()
                If index = 0 Then
                    .Top = 0
                Else
                    ' Buttons are stacked in list order, each directly below the previous one; the
                    ' scroll panel grows to the bottom of the last.
                    .Top = butLevels(index - 1).Top + butLevels(index - 1).Height
                End If
                .Left = SysTools.sn(25)
                .Width = pnlLevelsScroll.Width - .Left
                .Tag = Nothing
                pnlLevelsScroll.Height = .Top + .Height

                .HLColorClickSolid = Skin.Tools.HLColor
                .LinkLineDirection = Declarations.ButtonDirection.Right
                .LinkLineWidth = SysTools.sn(10)
                .LinkLineShow = False
                .HL_LineColor = .HLColorClickSolid
                .Tag = index 'set the tag to point to the level in the levels array
                .HLState = False 'set  on level selected

                .ForeColor = Color.White
                .AuxForeColor = Color.Transparent ''buttons never will be used or reserved
                .ListLocked = False
                .Left = SysTools.sn(25)
                .Width = pnlLevelsScroll.Width - .Left
                .AuthTask = EnumPermission.CreateUserAccessLevel '' will show the level as locked if user does not have permission to edit the access level

                AddHandler .ButCLick, AddressOf LevelSelected
                AddHandler .GestureMove, AddressOf ScrollGesture
                AddHandler .GestureStop, AddressOf ScrollReleased

            End With
        End If


        If Not IsNothing(level) Then

            With butLevels(index)
                .Text = level.AccessLevelTitle
                ' TagEx carries the level entity that selection and delete read back.
                .TagEx = level
                .Name = level.AccessLevelID.ToString
            End With

        End If

    End Sub

    Public Sub UpdatePermissionValues()
        For Each setting As DbSetting In EditorSettings.Settings

            If setting.EditType = "" Then
                Continue For
            End If

            Dim editSplit As String() = Split(setting.EditType, ":")

            Dim butListButton As but_ListButton = (EditorSettings.ButList.SingleOrDefault(Function(x) x.Tag = setting.SettingID))

            If IsNothing(butListButton) Then Continue For

            ' The list button's first child is the Yes button and its second the No button; this
            ' order is relied on here and in SetPermissionValue.
            Dim yesButton As but_SimpleButton = butListButton.Controls(0)
            Dim noButton As but_SimpleButton = butListButton.Controls(1)

            If setting.BoolValue Then
                yesButton.HLState = True
                noButton.HLState = False
            Else
                yesButton.HLState = False
                noButton.HLState = True
            End If

            Dim newChildSettingValue As ChildSettingValue = New ChildSettingValue(If(setting.BoolValue, ChildSettingValueEffectType.SET, ChildSettingValueEffectType.CLEAR), setting.Locked)
            ' An empty parent ID can only unhide buttons that no other permission has locked.
            SetPermissionValue("", setting.SettingID, newChildSettingValue)
            CheckChildPermissions(setting.SettingID, setting.BoolValue)
        Next
        ' Settings is cleared after one pass; LevelSelected fills it again for each level opened.
        EditorSettings.Settings = Nothing
        EditorSettings.SetListArrows(ListTopBut, EditorSettings.NumberOfVisibleSettingsButs, EditorSettings.NumberOfSettingsButs)
    End Sub


    Private Sub CheckChildPermissions(permissionID As String, permissionValue As Boolean)

        If Not Dependencies.PermissionsWithChildPermissions.ContainsKey(permissionID) Then Exit Sub
        Dim childSettingValues As Dictionary(Of String, ChildSettingValue)

        ' If permission's value is TRUE then get child list of TRUE actions
        If permissionValue Then
            childSettingValues = Dependencies.PermissionsWithChildPermissions(permissionID).ChildSettingValueWhenYES
            ' Else if permission's value is FALSE then get child list of FALSE actions
        Else
            childSettingValues = Dependencies.PermissionsWithChildPermissions(permissionID).ChildSettingValueWhenNO
        End If

        ' Only direct children are set here; deeper chains are settled by the re-walk in
        ' ButBool_Click.
        For Each childPermissionID As String In childSettingValues.Keys
            SetPermissionValue(permissionID, childPermissionID, childSettingValues(childPermissionID))
        Next
    End Sub

    Sub SetPermissionValue(parentPermissionID As String, childPermissionID As String, childPermissionValue As ChildSettingValue)

        Dim but = butList.SingleOrDefault(Function(x) x.Tag = childPermissionID)

        If IsNothing(but) Then
            Exit Sub
        End If

        Dim permission As DbUserAccessLevelPermission = SysData.UofW.UserAccessLevelPermissions.GetUserAccessLevelPermission(DbUserAccessLevel.AccessLevelID, childPermissionID)

        If IsNothing(permission) Then
            Exit Sub
        End If

        Dim yesButton As but_SimpleButton = but.Controls(0)
        Dim noButton As but_SimpleButton = but.Controls(1)

        If childPermissionValue.Locked Then
            yesButton.Visible = False
            noButton.Visible = False
            but.Aux2Text = parentPermissionID
        Else
            ' Logic to unhide buttons so long as the button not hidden by a different permission
            If (but.Aux2Text = "") OrElse (but.Aux2Text = parentPermissionID) Then
                yesButton.Visible = True
                noButton.Visible = True
                but.Aux2Text = ""
            End If
        End If

        ' Update permission value
        If childPermissionValue.ValueEffectType = ChildSettingValueEffectType.SET Then
            SavePermissionValue(permission, True)
            but.AuxText = "Yes"
            yesButton.HLState = True
            noButton.HLState = False
        ElseIf childPermissionValue.ValueEffectType = ChildSettingValueEffectType.CLEAR Then
            SavePermissionValue(permission, False)
            but.AuxText = "No"
            yesButton.HLState = False
            noButton.HLState = True
        ElseIf childPermissionValue.ValueEffectType = ChildSettingValueEffectType.NONE Then
            If permission.Value Then
                but.AuxText = "Yes"
            Else
                but.AuxText = "No"
            End If
        End If

    End Sub

    Private Sub SavePermissionValue(permissionID As String, value As Boolean)

        Dim permission As DbUserAccessLevelPermission = SysData.UofW.UserAccessLevelPermissions.GetUserAccessLevelPermission(DbUserAccessLevel.AccessLevelID, permissionID)
        SavePermissionValue(permission, value)
    End Sub

    Private Sub SavePermissionValue(dbUALPermission As DbUserAccessLevelPermission, value As Boolean)

        If IsNothing(dbUALPermission) Then Exit Sub
        ' An unchanged value is neither saved nor audited, so re-applying the same state
        ' repeatedly writes nothing.
        If dbUALPermission.Value = value Then Exit Sub

        dbUALPermission.Value = value
        SysData.UofW.UserAccessLevelPermissions.SaveChanges()
        AuditTrailsModel.ReportAction("Save Record", dbUALPermission.PermissionID,
                                      EnumAuditEventLabel.MEDIUM_SET_TO_.ToString, dbUALPermission.PermissionID, value)
    End Sub

#End Region

#Region "Form Events"

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.SUBMENU_OF.ToString, sender.Text)
        ' Clears the shared dialog text so the next keyboard entry does not start with this
        ' screen's last value.
        Msg.dialogMessage = ""
        Me.Close()
        MyBase.Dispose()
    End Sub

    Private Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
        ' Do nothing
    End Sub

    Public Sub ButBool_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)

        '' AUDIT TRAIL Reporting
        AuditTrailsModel.ReportAction("Edit Record",
                                      CType(sender.Tag, DbSetting).SettingID,
                                      EnumAuditEventLabel.MEDIUM_CHANGED_TO_.ToString,
                                      CType(sender.Tag, DbSetting).SettingID, sender.Text)

        ' Set ButtonList control
        With sender.Parent

            '' select bool value
            Dim boolValue As Boolean = False
            ' Only the text "Yes" means true; any other button text saves false.
            If sender.Text = "Yes" Then
                boolValue = True
            End If


            '' clear all list items before setting the HL state for this button.
            Dim but As but_SimpleButton
            ' Every control under the list button must be a but_SimpleButton for this typed loop;
            ' the others with different text lose their highlight.
            For Each but In .Controls
                If but.Text = sender.Text Then
                Else
                    but.HLState = False

                End If
            Next

            '' set the current button state to HL on
            sender.HLState = True

            Dim permissionID As String = CType(sender.Tag, DbSetting).SettingID

            ' The new value is saved before the re-walk below, which reads values back from the
            ' store.
            SavePermissionValue(permissionID, boolValue)
            CheckChildPermissions(permissionID, boolValue)
            'Set the correct permission button states in case a permission is forced to a certain state by a different permission.
            Dim thisPermissions As List(Of DbPermission) = SysData.UofW.Permissions.GetAll().ToList()
            For Each permission In thisPermissions
                Dim value As Boolean = SysData.UofW.UserAccessLevelPermissions.GetUserAccessLevelPermissionValue(DbUserAccessLevel.AccessLevelID, permission.PermissionID)
                CheckChildPermissions(permission.PermissionID, value)
            Next
        End With
    End Sub

    Private Sub ScrollGesture(ByVal sender As Object, ByVal XVal As Single, ByVal YVal As Single)

        ' The 7 is the same count as NumberOfVisibleButtons' initial value.
        SysTools.DoScrollGesture(sender, butLevels.Count, 7, pnlLevelsScroll, pnlLevelsScrollHolder, LevelsUpArrow, LevelsDwnArrow, YVal)
    End Sub

    Private Sub ScrollReleased(ByVal sender As Object, ByVal e As MouseEventArgs)
        ListTopBut = SysTools.DoScrollReleasedVars(butLevels, pnlLevelsScroll, NumberOfVisibleButtons - 1)
        SetListArrows(ListTopBut)
    End Sub


    Private Sub ScrollMouse(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        ' Halves the wheel delta, so one notch of 120 scrolls 60; it goes to the permissions list
        ' while that is visible, otherwise to the levels list.
        Dim let_YVal As Integer = e.Delta / 2
        If Not IsNothing(pnlSettingsHolder) AndAlso pnlSettingsHolder.Visible = True Then
            EditorSettings.ScrollGesture(sender, 0, let_YVal)
        Else
            ScrollGesture(sender, 0, let_YVal)
        End If

    End Sub

    Private Sub SetListArrows(ByVal topbut As Integer)
        Dim butcount As Integer = butLevels.Count
        'If ListArrow at maximum downwards scroll - disable
        If topbut > 0 Then
            LevelsUpArrow.Enabled = True
        Else
            LevelsUpArrow.Enabled = False
        End If

        ' With 7 visible rows, 8 buttons and topbut 2, 2 + 6 < 8 is false, so the down arrow is
        ' disabled.
        If topbut + NumberOfVisibleButtons - 1 < butcount Then
            LevelsDwnArrow.Enabled = True
        Else
            LevelsDwnArrow.Enabled = False
        End If

    End Sub

    Private Sub DownListArrow_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs)
        'Ensures that adding a new button which increases the length of the scrolling panel has a scrolldown arrow added to the next available space

        If pnlLevelsScroll.Height + pnlLevelsScroll.Top - lbutHeight * 1.3 < pnlLevelsScrollHolder.Height Then    '.3 higher than scroll distance
            pnlLevelsScroll.Top = -1 * (pnlLevelsScroll.Height - pnlLevelsScrollHolder.Height)
            LevelsDwnArrow.Enabled = False
        Else
            pnlLevelsScroll.Top -= lbutHeight
        End If

        LevelsUpArrow.Enabled = True

    End Sub

    Private Sub UpListArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        'Ensures that adding a new button which increases the length of the scrolling panel has a scrolldown arrow added to the next available space
        If pnlLevelsScroll.Top + lbutHeight * 1.3 >= 0 Then   '.3 higher than scroll distance
            pnlLevelsScroll.Top = 0
            LevelsUpArrow.Enabled = False
        Else
            pnlLevelsScroll.Top += lbutHeight
        End If

        LevelsDwnArrow.Enabled = True
    End Sub


    Private Sub LevelSelected(sender As but_ListButton, e As EventArgs)

        If ResetLevelHighlight(sender) Then
            AuditTrailsModel.ReportAction("Open Record", sender.Text, EnumAuditEventLabel.MEDIUM_SELECT_MODIFY.ToString(), sender.Text)

            EditorSettings.Settings = CreatePermissionList((CType(sender.TagEx, DbUserAccessLevel)).AccessLevelID)
            UpdatePermissionValues()
        End If
    End Sub


    Private Function ResetLevelHighlight(levelbut As but_ListButton) As Boolean

        ' A second click on the open level closes it and returns False, so LevelSelected does not
        ' reload permissions.
        If levelbut Is prevLevelBut Then
            pnlSettingsHolderOverlay.Visible = False
            pnlSettingsHolder.Visible = False
            levelbut.HLState = 0
            levelbut.LinkLineShow = False
            levelbut.BorderShow = True
            prevLevelBut = Nothing

            butFunc(EnumFuncButtons.NewLevel).Text = "Create New Access Level"
            butFunc(EnumFuncButtons.NewLevel).Tag = "Create"
            butFunc(EnumFuncButtons.NewLevel).Enabled = True

            AuditTrailsModel.ReportAction("Close Record", levelbut.Text, EnumAuditEventLabel.MEDIUM_CLOSE.ToString, levelbut.Text)

            Return False

        Else
            If Not IsNothing(prevLevelBut) Then
                prevLevelBut.HLState = False
                prevLevelBut.LinkLineShow = False
                prevLevelBut.BorderShow = True
            End If
            pnlSettingsHolderOverlay.Visible = True
            pnlSettingsHolder.Visible = True
            levelbut.HLState = True
            prevLevelBut = levelbut
            levelbut.LinkLineShow = True
            levelbut.BorderShow = False
            ' Unused levels turn the function button into Delete. For used levels it shows Create
            ' but is disabled, so no level can be created while a used level is open.
            If Not CheckIfused(CType(levelbut.TagEx, DbUserAccessLevel)) Then
                butFunc(EnumFuncButtons.NewLevel).Text = "Delete unused Access Level"
                butFunc(EnumFuncButtons.NewLevel).Tag = "Delete"
                butFunc(EnumFuncButtons.NewLevel).Enabled = True
            Else
                butFunc(EnumFuncButtons.NewLevel).Text = "Create New Access Level"
                butFunc(EnumFuncButtons.NewLevel).Tag = "Create"
                butFunc(EnumFuncButtons.NewLevel).Enabled = False
            End If
        End If
        Return True
    End Function


#End Region

#Region "FORM LIFECYCLE"

    Private Sub Editor_Permissions_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        pnlLevelsEditor = Nothing
        pnlLevelsScrollHolder = Nothing
        pnlLevelsScroll = Nothing
        LevelsDwnArrow = Nothing
        LevelsUpArrow = Nothing
        ' Integer fields set to Nothing become 0, so nothing on this form is expected to run after
        ' it closes.
        NumberOfVisibleButtons = Nothing
        pnlSettingsHolder = Nothing
        pnlSettingsEditor = Nothing
        pnlSettingFunc = Nothing
        backPanel = Nothing
        scrollholder = Nothing
        pnlListscroll = Nothing
        ListDownArrow = Nothing
        NumberOfSettingsButs = Nothing
        NumberOfVisibleSettingsButs = Nothing
        ListUpArrow = Nothing
        ListTopBut = Nothing
        butHeight = Nothing
        butLevels = Nothing
        butList = Nothing
        butFunc = Nothing
        but_Func = Nothing
        spacer = Nothing
        fwidth = Nothing
        fheight = Nothing
        fTop = Nothing
        fLeft = Nothing
        listTop = Nothing
        ListHeight = Nothing
        prevLevelBut = Nothing
        pnlHeader = Nothing
        Logo_new = Nothing
        but_back_new = Nothing
        but_help_new = Nothing
        but_user_new = Nothing
        but_bat_new = Nothing
        lwidth = Nothing
        lheight = Nothing
        lTop = Nothing
        lLeft = Nothing
        lbutHeight = Nothing
        lspacer = Nothing
    End Sub
    Private Sub Editor_Permissions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        PageMenu = "Permissions Editor"
        Header_New.ShowPageHelp(PageMenu, False)
        SysTools.SetPos(Me)
        MyBase.Show()
        Me.BringToFront()
        Transition.fade_in(Me, 10)

    End Sub

#End Region

#Region "ENUMERATIONS"

    Private Enum EnumFuncButtons
        NewLevel
    End Enum

#End Region
End Class
