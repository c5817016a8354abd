Imports daltaRa.Common
Imports daltaRa.Validator
Imports daltaRa.Database
Imports daltaRa.Data
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.PresentationLayer.Debug

''' <summary>
''' Administrator screen for listing, creating, editing, deactivating, re-activating and deleting
''' user accounts, and for editing the password format setting. Edits go into a detached copy
''' (mSelectedUser) and reach the repository only in SaveUserChanges, or through the delete path.
''' </summary>
Public Class Editor_Users
    Inherits Form
    Implements iFormDisplay_New

    ''' <summary>
    ''' Shared by CreatePasswordFormats and NumericEdit_Click, which finds the length setting by
    ''' this text. Both must use the same value.
    ''' </summary>
    Const minimumPasswordLengthSettingDescription = "Minimum password length"

    Private pnlBut As pnl_SimplePanel
    Private pnlButNewUser As pnl_SimplePanel
    Private MyButFunc(6) As but_SimpleButton
    Private MyBut_func(6) As ButtonProperties
    Public but_Menu(8) As but_SimpleButton
    Private defaultUser As Boolean
    Private pnl_Menu As pnl_SimplePanel
    Private MyOwner As Form
    Public MenuArray(8) As String
    Private pnlUserEditor As pnl_SimplePanel
    Private pnlListScrollHolder As pnl_SimplePanel
    Private pnlList_Scroll As pnl_SimplePanel
    Private LevelsUpArrow As but_IndentedRound
    Private LevelsDwnArrow As but_IndentedRound

    ''' <summary>
    ''' Edit moves the editor panel further left than the other modes.
    ''' </summary>
    Public Enum Disp_type
        Create
        Edit
        Authority
    End Enum

    ''' <summary>
    ''' Values index MyButFunc and MyBut_func: NewUser 0, ResetPW 1, SaveChanges 2, Close 3,
    ''' CloseFormat 4, SaveFormat 5.
    ''' </summary>
    Private Enum EnumFuncButtons
        NewUser
        ResetPW
        SaveChanges
        Close
        CloseFormat
        SaveFormat
    End Enum

    ''' <summary>
    ''' Values are slots in MenuArray and but_Menu. FormatPW = 5 must stay in step with
    ''' MenuArray(5).
    ''' </summary>
    Private Enum eMenuButs
        EditLevels
        FormatPW = 5
    End Enum

    Public UserList As List(Of but_ListButton)

    Private mUserRepository As DbUserRepository

    ''' <summary>
    ''' Number of list rows that fit in the holder at once.
    ''' </summary>
    Private NumberOfVisButs As Integer = 7
    Private List_Topbut As Integer = 0

    'Our collection of item of the list
    Private mSelectedUser As DbUser
    ''' <summary>
    ''' -1 means no account is selected.
    ''' </summary>
    Private mSelectedUserIndex As Integer = -1
    Private mUsers As List(Of DbUser)

    ' Users list screen objects
    Private PnlUserInfoHolder As pnl_SimplePanel
    Private butUserName As but_ListButton
    Private butUserFullName As but_ListButton
    Private butUserexpiry As but_ListButton
    Private butAutoLogoff As but_ListButton
    Private butUserAccessLevel As but_ListButton
    Private butTempPWord As but_ListButton
    Private butNewUser As but_ListButton
    Private lblUserStatus As but_ListButton
    Private lblPWordStatus As pnl_SimplePanel
    Private lblLastLogin As pnl_SimplePanel
    Private ButReset As but_ListButton

    Private pnlMsg As pnl_SimplePanel

    Public NumberOfSettingsButs As Integer = 0
    Public NumberOfVisibleSettingsButs As Integer = 10
    Public ListUpArrow As but_IndentedRound
    Public ListTopBut As Integer = 0
    Private startbut As Integer = 0
    Private VarMax As Integer

    Private List_Top As Integer
    Private ListButheight As Integer = Sn(52)
    Private userButHeight As Integer = ListButheight + Sn(6)
    Private Userspacer As Integer = Sn(8)
    Dim mScrollLocked As Boolean = False
    Private Updating As Boolean = False
    Private pnlHeader_new As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
    Public backPanel As pnl_SimplePanel
    Public scrollholder As pnl_SimplePanel
    Public pnlListscroll As pnl_SimplePanel
    Public pnlListFunc As pnl_SimplePanel
    Public ListDownArrow As but_IndentedRound
    Public butHeight As Integer = Page_Menus_New.sbheight + Sn(8)
    Public butLevels As New List(Of but_ListButton)
    Public butList As New List(Of but_ListButton)
    Public pnlHead As New List(Of pnl_SimplePanel)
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
    Public pnlFormatEditor As pnl_SimplePanel
    Public pnlHolder As pnl_SimplePanel
    Private pnlFormat As pnl_SimplePanel
    ''' <summary>
    ''' Holds the stored format string, "length-markers".
    ''' </summary>
    Private UPWFormat As String = ""
    Private dtp As New DateTimePicker
    Dim PWlength As String = ""
    Dim PWLower As String = ""
    Dim PWUpper As String = ""
    Dim PWNumber As String = ""
    Dim PWChar As String = ""

    ''' <summary>
    ''' Registers this form as the active one. Save refreshes that form.
    ''' </summary>
    Private Sub Users_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        AppGlobals.ActiveForm = Me
    End Sub

    Private Sub Users_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        pnlBut = Nothing
        MyButFunc = Nothing
        MyBut_func = Nothing
        but_Menu = Nothing
        pnl_Menu = Nothing
        MyOwner = Nothing
        MenuArray = Nothing
        pnlUserEditor = Nothing
        pnlListScrollHolder = Nothing
        pnlList_Scroll = Nothing
        LevelsUpArrow = Nothing
        LevelsDwnArrow = Nothing
        UserList = Nothing
        NumberOfVisButs = 0
        List_Topbut = 0
        If Not IsNothing(UserList) Then
            UserList.Clear()
            UserList = Nothing
        End If
        If Not IsNothing(mUsers) Then
            mUsers.Clear()
            mUsers = Nothing
        End If
        mUserRepository = Nothing

    End Sub

    Private Sub User_Editor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub Users_Load(sender As Form, e As EventArgs) Handles Me.Load
        SetPos(Me)
        Show()
        BringToFront()
        fade_in(Me, 3)
    End Sub

    ''' <summary>
    ''' Order matters: the account list must be loaded before DrawUserSelector iterates it.
    ''' DrawUserAccountPanel reads the editor panel's size, so it must come after.
    ''' </summary>
    Public Sub LoadForm(sender As Form)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)


        MyOwner = sender
        ' hide form and resetform items to default
        Visible = False
        Header_New.SetSize_New(Me, False, True, True, True)

        SystemSettings.TaskGroup_Max = -1
        ' The form starts hidden and fully transparent so fade_in in Users_Load can fade it in.
        Me.Visible = False
        Me.Opacity = 0


        DrawHeader_New()

        DisplayPageMenu()

        ' Obtain a reference to the user repository.
        mUserRepository = SysData.UofW.UserRepository

        LoadUserAccounts()

        DrawUserSelector(Disp_type.Edit)
        DrawUserAccountPanel()

        ' Read only by later clicks, so it is set last.
        defaultUser = ActiveSession.User.Username = "DefaultUser"

    End Sub

    ''' <summary>
    ''' Save is enabled exactly when the working copy is complete, recomputed after every edit.
    ''' </summary>
    Private Sub CanSave()

        If UserAccountIsComplete(mSelectedUser) Then

            MyButFunc(EnumFuncButtons.SaveChanges).Enabled = True
        Else
            MyButFunc(EnumFuncButtons.SaveChanges).Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' True for the two support account names.
    ''' </summary>
    Private Function SuperUser()
        If mSelectedUser.Username = "daltaRaSupport" Or mSelectedUser.Username = "daltaRa Support" Then
            SuperUser = True
        Else
            SuperUser = False
        End If
    End Function

    ''' <summary>
    ''' The support accounts never get the action button. Other accounts need to be both complete
    ''' and already stored.
    ''' </summary>
    Private Sub showDeleteButton()

        If SuperUser() Then
            ButReset.Enabled = False
        ElseIf UserAccountIsComplete(mSelectedUser) AndAlso UserAccountHasBeenSaved(mSelectedUser) Then
            ButReset.Enabled = True
        Else
            ButReset.Enabled = False
        End If


    End Sub
    ''' <summary>
    ''' subroutine creates the first menu that is displayed when the user has selected Menu from the Main Menu
    ''' </summary>

    Private Sub DisplayPageMenu()
        'Set up page menu
        MenuArray(0) = "1,Edit Access Levels,Edit Levels,Blue," & CInt(EnumPermission.daltaRa_3_Security_Levels).ToString
        ' Slot 5 must match eMenuButs.FormatPW, which the code uses to enable and disable this
        ' menu button. The third field, "FormatPW" or "Edit Levels", is the Tag tested in
        ' PageMenu_Click_New.
        MenuArray(5) = "1,Set Password Format,FormatPW,Blue," & CInt(EnumPermission.daltaRa_3_Security).ToString
        Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
    End Sub

    Private Sub DrawHeader_New()
        ' draw header and create header text/logo
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, "User Accounts Editor")

    End Sub

    ' Loads all User Accounts from the database
    Private Sub LoadUserAccounts()

        ' Reloading the user accounts from database every time means that any changes to the data occurring 
        ' when the Validator is running get sorted out.

        ' Make sure list of users is cleared
        If Not IsNothing(mUsers) Then
            mUsers.Clear()
            mUsers = Nothing
        End If

        ' Make sure that we have an active repository for User Accounts.
        If IsNothing(mUserRepository.Table) Then mUserRepository = SysData.UofW.UserRepository

        ' Load the users from the table, ordered by the user name.
        mUsers = mUserRepository.SelectAll.OrderBy(Function(p) p.Username).ToList

        ' Mark non-administrator accounts whose expiry date has passed as Expired.

        Dim dateNow As New daltaRa.Common.daltaRaDateTime
        ' Accounts are reloaded every time, so changes made by other parts of the program while
        ' this screen is open show up.
        For i As Integer = 0 To mUsers.Count - 1
            ' All entries start unchanged, so SaveUserAccounts stamps ModifiedDate only on
            ' accounts edited afterwards.
            mUsers(i).HasChanges = False

            ' Expiry is stored as UTC ticks. New Date(ticks) has an unspecified kind, which
            ' ToLocalTime treats as UTC.
            Dim exp_date As New daltaRa.Common.daltaRaDateTime(New Date(mUsers(i).ExpiryDate).ToLocalTime.ToString)
            ' Administrators are never marked expired here. The status change is only made to the
            ' loaded copy.
            If exp_date.GetTicks <= dateNow.GetTicks And Not UserModel.IsAdmin(mUsers(i).AccessLevelID) Then
                mUsers(i).Status = DbUser.EnumStatus.Expired
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the shared dialog reply before closing, so the next screen doesn't read this one's
    ''' last entry.
    ''' </summary>
    Public Sub Back_Click(sender As but_IndentedRound, e As System.EventArgs) Implements iFormDisplay_New.Back_Click
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.OpenPreviousForm.ToString)
        Msg.dialogMessage = ""
        Me.Hide()
        Close()
        MyBase.Dispose()
    End Sub

    ' Load the next page = the choosen task (if allowed)
    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As EventArgs) Implements iFormDisplay_New.PageMenu_Click_New
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.NavigateToClickedItem.ToString, sender.Text)
        Dim SelectedVal = sender.Tag.ToString
        Select Case SelectedVal
            Case "Edit Levels"
                AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.ConfigurePermissions.ToString, sender.Text)
                Dim perm = New Editor_Permissions
                perm.LoadForm()
                ' The header is hidden while the permissions editor is shown modally and comes
                ' back when it closes.
                pnlHeader_new.Hide()
                perm.ShowDialog(Me)
                perm = Nothing
                pnlHeader_new.Show()
            Case "FormatPW"
                DrawPasswordFormat()
        End Select

    End Sub

    Private Sub DrawPermissionsEditor()

    End Sub

    Sub DrawPasswordFormat()
        ' The account editor and the format menu button stay disabled until Close Format or Save
        ' Format.
        pnlUserEditor.Enabled = False
        but_Menu(5).Enabled = False
        ' Create the Format Pane Panel
        If Not IsNothing(pnlFormatEditor) Then pnlFormatEditor.Dispose()
        pnlFormatEditor = New pnl_SimplePanel
        With pnlFormatEditor
            .Visible = True
            .Parent = Me
            .BringToFront()
            Set_SimplePanel_New(pnlFormatEditor)
            .ColorFillSolid = Skin.Panels.PanelColor
            .Corners.All = Skin.Panels.PanelCornerRadius
            .Left = pnlUserEditor.Left + pnlUserEditor.Width + Sn(30)
            .Width = Skin.Background.FramePos_right - .Left - Sn(20)
            .Top = pnlUserEditor.Top
            .Height = pnlUserEditor.Height
            .Font = eFont.Font("Calibri", Sn(14), FontStyle.Regular)
            .ForeColor = Color.White
            .TextMargin = New Padding(0, Sn(3), 0, 0)
            .TextAlign = ContentAlignment.TopCenter
            .Text = "Password Format Preferences"
        End With

        ' Create the password description setting pane
        pnlFormat = New pnl_SimplePanel
        With pnlFormat
            .Parent = pnlFormatEditor
            Set_SimplePanel_New(pnlFormat)
            .Left = Sn(12)
            .Height = Sn(36)
            ' pnlFormat is positioned first because pnlHolder's height is measured to its top.
            .Top = pnlFormatEditor.Height - .Height - Sn(15)
            .Width = pnlFormatEditor.Width - 2 * .Left
            .BackColor = Color.Transparent
            .Enabled = True
        End With
        ' Create the password format setting pane
        pnlHolder = New pnl_SimplePanel
        With pnlHolder
            .Visible = True
            .Parent = pnlFormatEditor
            Set_SimplePanel_New(pnlHolder)
            .ColorFillSolid = Skin.Panels.PanelColor
            .Corners.All = Skin.Panels.PanelCornerRadius
            .Left = Sn(10)
            .Width = pnlFormatEditor.Width - 2 * .Left
            .Top = Sn(50)
            .Height = pnlFormat.Top - .Top - Sn(10)
            .Font = eFont.Font("Calibri", Sn(14), FontStyle.Regular)
            .ForeColor = Color.White
            .TextMargin = New Padding(0, Sn(3), 0, 0)
            .TextAlign = ContentAlignment.TopCenter
        End With


        spacer = Sn(10)
        Dim numericFormatSettings As New List(Of DbSetting)

        numericFormatSettings = CreatePasswordFormats()

        EditorSettings.Init_Simple(Me, numericFormatSettings)
        EditorSettings.DrawSettingsButtons_2(False, EnumPermission.daltaRa_3_Security_Users, pnlHolder)

        ' This pane is rebuilt each time it opens. The old Close/Save Format buttons have their
        ' handlers removed and are disposed first, so one click doesn't fire ButFunc_Click twice.
        If Not IsNothing(MyButFunc(EnumFuncButtons.CloseFormat)) Then
            RemoveHandler MyButFunc(EnumFuncButtons.CloseFormat).ButMouseUp, AddressOf ButFunc_Click
            MyButFunc(EnumFuncButtons.CloseFormat).Dispose()
            MyButFunc(EnumFuncButtons.CloseFormat) = Nothing

        End If
        If Not IsNothing(MyButFunc(EnumFuncButtons.SaveFormat)) Then
            RemoveHandler MyButFunc(EnumFuncButtons.SaveFormat).ButMouseUp, AddressOf ButFunc_Click
            MyButFunc(EnumFuncButtons.SaveFormat).Dispose()
            MyButFunc(EnumFuncButtons.SaveFormat) = Nothing
        End If
        If Not IsNothing(MyBut_func(EnumFuncButtons.CloseFormat)) Then
            MyBut_func(EnumFuncButtons.CloseFormat) = Nothing
        End If
        If Not IsNothing(MyBut_func(EnumFuncButtons.SaveFormat)) Then
            MyBut_func(EnumFuncButtons.SaveFormat) = Nothing
        End If
        ' The button text and Tag must match the "Close Format" and "Save Format" cases in
        ' ButFunc_Click.
        MyBut_func(EnumFuncButtons.CloseFormat) = New ButtonProperties(50, True, "Close", "Close Format", ButtonProperties.eHLStyle.Normal, EnumPermission.daltaRa_3_Security)
        MyBut_func(EnumFuncButtons.SaveFormat) = New ButtonProperties(50, True, "Save", "Save Format", ButtonProperties.eHLStyle.Normal, EnumPermission.daltaRa_3_Security)
        ' All three button strips share MyButFunc and MyBut_func. Each strip gets its own slot
        ' range from EnumFuncButtons: 0 for the new-user strip, 1 to 3 for the account strip, 4 to
        ' 5 for this one. New buttons must use free slots, or they overwrite another strip's
        ' button.
        CreateMenuStrip_new(pnlFormat, MyBut_func, MyButFunc, MeasureType.Percentage, EnumFuncButtons.CloseFormat, EnumFuncButtons.SaveFormat, 0, 0, 0, 0, False)
        AddHandler MyButFunc(EnumFuncButtons.CloseFormat).ButMouseUp, AddressOf ButFunc_Click
        AddHandler MyButFunc(EnumFuncButtons.SaveFormat).ButMouseUp, AddressOf ButFunc_Click
    End Sub

    Private Function CreatePasswordFormats() As List(Of DbSetting)
        Dim passwordSettingList As New List(Of DbSetting)


        ' Reopening the pane reloads PWlength and the markers from the stored setting, so unsaved
        ' toggles from a closed pane are lost.
        UPWFormat = SysData.UofW.Settings.GetSingle("UPWFormat").Value

        ' UPWFormat has the form "length-markers", e.g. "8-aA0@". Part 0 is the minimum length and
        ' part 1 lists the required character classes.
        Dim formatList As String = GetSplit(1, UPWFormat, "-", False)

        Dim formatSetting(5) As DbSetting
        'upw_length
        formatSetting(0) = New DbSetting
        With formatSetting(0)
            .Name = minimumPasswordLengthSettingDescription
            .Value = GetSplit(0, UPWFormat, "-", False)
            .EditType = "Num"
            .SettingID = "Length"
            PWlength = .Value
            passwordSettingList.Add(formatSetting(0))
        End With

        ' Information item stating that any of the following items will do for a password
        formatSetting(1) = New DbSetting

        With formatSetting(1)
            .Name = "Passwords must contain at least one:"
            .Value = Sn(20)
            .EditType = "HEADER"

            passwordSettingList.Add(formatSetting(1))
        End With

        ' If UPW Contains "a" then it is necessary for at least 1 character a-z to appear in UPW as character at position 0 to length-1
        ' similarly for A..Z, 0..9
        formatSetting(2) = New DbSetting
        With formatSetting(2)
            .Name = "Lower case letter"
            ' Contains is case-sensitive, so "a" (lower) and "A" (upper) are separate markers.
            If formatList.Contains("a") Then
                .Value = 1
                PWLower = "a"
            Else
                .Value = 0
                PWLower = ""
            End If
            .EditType = "Bool"
            .SettingID = "Lower"
            passwordSettingList.Add(formatSetting(2))
        End With
        formatSetting(3) = New DbSetting
        With formatSetting(3)
            .Name = "Upper case letter"
            If formatList.Contains("A") Then
                .Value = 1
                PWUpper = "A"
            Else
                .Value = 0
                PWUpper = ""
            End If
            .EditType = "Bool"
            .SettingID = "Upper"
            passwordSettingList.Add(formatSetting(3))
        End With
        formatSetting(4) = New DbSetting
        With formatSetting(4)
            .Name = "Number"
            If formatList.Contains("0") Then
                .Value = 1
                PWNumber = "0"

            Else
                .Value = 0
                PWNumber = ""
            End If
            .EditType = "Bool"
            .SettingID = "Number"
            passwordSettingList.Add(formatSetting(4))
        End With

        formatSetting(5) = New DbSetting
        With formatSetting(5)
            .Name = "Special character:      " & KB_Alpha.GetSpecialChars
            If formatList.Contains("@") Then
                .Value = 1
                PWChar = "@"
            Else
                .Value = 0
                PWChar = ""
            End If
            .EditType = "Bool"
            .SettingID = "SChar"
            passwordSettingList.Add(formatSetting(5))
        End With


        Return passwordSettingList

    End Function

    Public Sub DrawUserSelector(dispType As Disp_type)
        ' Updating stays True until DrawUserAccountList finishes drawing the buttons.
        Updating = True
        Dim ListWidth As Integer = Sn(400)
        Dim updateFormHeight As Integer = Sn(640)
        Dim updateFormTop As Integer = Sn(130), UpdateFormLeft As Integer = Sn(PageLeft + 100), formgutter As Integer = Sn(12)
        If dispType = Disp_type.Edit Then
            UpdateFormLeft = Sn(PageLeft + 48)
        End If
        ' The editor panel, list holder and arrows are built only once. The new-user strip below
        ' is created on every call.
        If pnlUserEditor Is Nothing Then
            ' körs precis i början av LoadForm(ursprungligt )
            pnlUserEditor = New pnl_SimplePanel
            With pnlUserEditor
                .Visible = True
                .Parent = Me '
                .BringToFront()
                Set_SimplePanel_New(pnlUserEditor)
                .ColorFillSolid = Skin.Panels.PanelColor
                .Corners.All = Skin.Panels.PanelCornerRadius
                .Top = updateFormTop
                .Left = UpdateFormLeft
                .Width = ListWidth + Sn(44) ' 44= 2x22 (2 scrollholder border pix)
                .Height = updateFormHeight
                .Font = eFont.Font("Calibri", Sn(14), FontStyle.Regular)
                .ForeColor = Color.White
                .TextMargin = New Padding(0, Sn(3), 0, 0)
                .TextAlign = ContentAlignment.TopCenter
                .Text = "User Accounts"
            End With


            ' Create the User Account List holder
            pnlListScrollHolder = New pnl_SimplePanel
            With pnlListScrollHolder
                .Parent = pnlUserEditor
                Set_SimplePanel_New(pnlListScrollHolder)
                .ColorFillSolid = Skin.Panels.PanelColor
                .Top = Sn(45)
                .Left = Sn(1)
                .Name = "List Holder Panel"
                .Width = pnlUserEditor.Width - .Left - Sn(40)
                ' The holder shows NumberOfVisButs rows. With 52-pixel buttons that is 7 × 52 =
                ' 364.
                .Height = NumberOfVisButs * ListButheight
            End With

            ' Create the list scroller panel
            pnlList_Scroll = New pnl_SimplePanel
            With pnlList_Scroll
                .Parent = pnlListScrollHolder
                Set_SimplePanel_New(pnlList_Scroll)
                .Margin = New Padding(0)
                .Padding = New Padding(0)
                .ColorFillSolid = Skin.Panels.PanelColor
                .Top = 0
                .Left = 1
                .Name = "Scrolling Panel"
                .Width = pnlListScrollHolder.Width - .Left

            End With
            ' Leaves 60 pixels under the list for the new-user strip, which sits 15 below the list
            ' and is 36 high.
            pnlUserEditor.Height = pnlListScrollHolder.Top + pnlListScrollHolder.Height + Sn(60)
            LevelsUpArrow = New but_IndentedRound
            With LevelsUpArrow
                .Parent = pnlUserEditor
                Set_ArrowButton_New(LevelsUpArrow, ButtonDirection.Up)
                .Tag = "List"
                .Enabled = False

                .Width = Sn(36)
                .Height = Sn(36)
                .Left = pnlUserEditor.Width - Sn(5) - .Width
                ' The arrows sit 20 above and 20 below the holder's midline.
                .Top = pnlListScrollHolder.Top + (pnlListScrollHolder.Height / 2) - Sn(20) - .Height
                AddHandler .ButCLick, AddressOf UpListArrow_Click
            End With
            LevelsDwnArrow = New but_IndentedRound
            With LevelsDwnArrow
                .Parent = pnlUserEditor
                Set_ArrowButton_New(LevelsDwnArrow, ButtonDirection.Down)
                .Enabled = False
                .Tag = "List"
                .Width = Sn(36)
                .Height = Sn(36)
                .Left = pnlUserEditor.Width - Sn(5) - .Width
                .Top = pnlListScrollHolder.Top + (pnlListScrollHolder.Height / 2) + Sn(20)
                AddHandler .ButCLick, AddressOf DownListArrow_Click
            End With

        End If

        pnlButNewUser = New pnl_SimplePanel
        With pnlButNewUser
            .Parent = pnlUserEditor
            Set_SimplePanel_New(pnlButNewUser)
            .Left = pnlListScrollHolder.Left + Sn(12)
            .Top = pnlListScrollHolder.Top + pnlListScrollHolder.Height + Sn(15)
            .Width = pnlListScrollHolder.Width - .Left * 2
            .Height = Sn(36)
            .BackColor = Color.Transparent
            .Enabled = True
        End With

        MyBut_func(EnumFuncButtons.NewUser) = New ButtonProperties(100, True, "Create New User Account", _
                                                                   "Create New User Account", _
                                                                   ButtonProperties.eHLStyle.Normal, EnumPermission.daltaRa_3_Security)
        ' Passes slot range 0 to 0, so only the NewUser button is built.
        CreateMenuStrip_new(pnlButNewUser, MyBut_func, MyButFunc, MeasureType.Percentage, 0, 0, 0, 0, 0, 0, False)
        AddHandler MyButFunc(EnumFuncButtons.NewUser).ButMouseUp, AddressOf ButFunc_Click

        DrawUserAccountList()


    End Sub

    Private Sub DrawUserAccountList(Optional reloadUserAccounts As Boolean = False)

        ClearButtonList()

        If reloadUserAccounts Then
            LoadUserAccounts()
        End If

        ' Rebuilding the list always clears the selection.
        mSelectedUserIndex = -1
        mSelectedUser = Nothing

        If IsNothing(UserList) Then
            UserList = New List(Of but_ListButton) '  we only want to do this once
        End If
        Dim userData As New List(Of DbUser)
        ' The two support accounts and DefaultUser are never listed, so they cannot be selected,
        ' edited or deleted here.
        For Each user In mUsers
            ' User account for daltaRa Support is not available for selection in User Accounts editor.
            'daltaRaSupport, daltaRa Support and DefaultUser are locked account that cannot be changed.
            If user.Username <> "daltaRaSupport" And
               user.Username <> "daltaRa Support" And
               user.Username <> "DefaultUser" Then
                userData.Add(user)
            End If
        Next
        For i As Integer = 0 To userData.Count - 1
            ' We have an empty list and a list of item that we whant to draw 
            Dim user = userData(i)
            UserList.Add(New but_ListButton)
            DrawUserListBut(i, user)
        Next
        Updating = False

        LockUserAccountList(False)

    End Sub

    Private Sub DrawUserListBut(index As Integer, user As DbUser)

        With UserList(index)
            .Parent = pnlList_Scroll
            .Height = userButHeight
            Set_ListButton_New(UserList(index), but_ListButton.eStyle.Task)
            .Padding = New Padding(Sn(0), CInt(Userspacer / 2), Sn(20), CInt(Userspacer / 2))
            .Enabled = True
            .Visible = True
            .BringToFront()
            ' Tag is the position in UserList, which skips the protected accounts. It matches
            ' UserList indexes but not mUsers indexes.
            .Tag = index
            .Left = Sn(12)

            .TextAlign = ContentAlignment.MiddleCenter
            .AuxSpacePercent = 40
            .AuxFont = eFont.Font("Calibri", Sn(10), FontStyle.Regular)
            If Not IsNothing(user) Then
                .TagEx = user
                .Text = user.FullName
                .AuxText = user.Username

            Else
                .Text = "..."
            End If

            .Height = ListButheight
            .Width = pnlList_Scroll.Width - .Left

            If index = 0 Then
                .Top = 0
            Else
                ' Buttons are stacked with no gap. With 52-pixel buttons the third one starts at
                ' 104.
                .Top = UserList(index - 1).Top + UserList(index - 1).Height
            End If

            ' The scroll panel grows to the bottom of the last button, which the arrow logic uses
            ' as the list height.
            pnlList_Scroll.Height = .Top + .Height
            .HLColorClickSolid = Skin.Tools.HLColor
            .LinkLineDirection = ButtonDirection.Right
            .LinkLineWidth = Sn(10)
            .LinkLineShow = False
            .HL_LineColor = .HLColorClickSolid
            .AuthTask = EnumPermission.daltaRa_3_Security_Users

            AddHandler .GestureMove, AddressOf ScrollGesture
            AddHandler .ButDoubleCLick, AddressOf ButList_DoubleClick
            AddHandler .ButCLick, AddressOf ButList_Click
            AddHandler .GestureStop, AddressOf Scrollreleased


        End With
    End Sub

    Public Sub ButList_Click(ByVal sender As but_ListButton, ByVal e As EventArgs)
        ' Clicks are ignored while the list is being rebuilt.
        If Updating Then Exit Sub
        HighLightUser(sender)
    End Sub

    Private Sub Highlightbut(but As but_ListButton, status As Boolean)
        Select Case status
            Case True
                but.HLState = True
                but.ForeColor = Skin.Editor.VarsEditor.SelectedForeColor
                but.AuxForeColor = Skin.Editor.VarsEditor.SelectedAuxForeColor
            Case False
                but.HLState = False
                but.ForeColor = Skin.Editor.VarsEditor.ForeColor
                but.AuxForeColor = Skin.Editor.VarsEditor.AuxForeColor
        End Select
    End Sub

    Private Sub HighLightUser(sender As but_ListButton)

        Dim but As but_ListButton = sender
        Dim index As Integer = CInt(sender.Tag)
        Dim accessLevel As String = ""

        ' Clicking the button that is already selected closes the editor, returning the screen to
        ' its no-selection state.
        If index = mSelectedUserIndex Then
            ' Reset highlighting of item i list of user and clear the user info editor
            Set_DisActiveBut(sender)
            mSelectedUserIndex = -1
            SetUserInfoDisplay()
            pnlButNewUser.Enabled = True
            LockUserAccountList(False)
            but_Menu(eMenuButs.FormatPW).Enabled = True
        Else


            mSelectedUser = Nothing ' clear the previously selected user
            Dim user As DbUser = Nothing
            ' find DbUser
            If Not IsNothing(but.TagEx) Then
                ' The account is re-read from the repository by user name, so the editor starts
                ' from stored values, not from the list copy.
                user = SysData.UofW.UserRepository.GetSingle(CType(but.TagEx, DbUser).Username)
            ElseIf Not IsNothing(but.Text) AndAlso but.Text <> "..." Then
                user = SysData.UofW.UserRepository.GetSingle(but.Text)
            Else
                ' A button with no account and the text "..." is the placeholder drawn by
                ' CreateNewUser, so a fresh account is started.
                user = UserModel.NewAccount()
            End If
            ' Is this a user selected from the list (user has an index)?
            If mSelectedUserIndex <> -1 Then
                ' Reset view heightlighting before highlighting the user button.
                Set_DisActiveBut(UserList(mSelectedUserIndex))
                UserList(mSelectedUserIndex).Refresh()
            End If

            Set_activeBut(sender) ' user pressed the users name, so highlight it
            ' Make a copy of the user and load it to the global selected user
            mSelectedUser = New DbUser
            ' CloneUserTo does not copy the password, so it is copied here for the "~" test below.
            CloneUserTo(mSelectedUser, user)
            mSelectedUser.Password = user.Password

            mSelectedUserIndex = index  ' the user


            SetUserInfoDisplay()        ' Draw the user accounts information if one selected, else hide it.
            AuditTrailsModel.ReportAction("Open Record", "", EnumAuditEventLabel.OpenRecord.ToString, mSelectedUser.Username)

            Dim permLevel As Integer
            ' When logged in as DefaultUser, the new account is forced to access level 3 with the
            ' far-future expiry. The temporary password is taken from the
            ' First_Admin_Temporary_Password setting and kept off screen.
            If defaultUser Then
                ' Populate window for creation of the first.
                permLevel = 3
                accessLevel = SysData.UofW.UserAccessLevels.GetSingleByID(permLevel, False).AccessLevelTitle
                mSelectedUser.ExpiryDate = Date.Parse("1/Jun/5001 11:15:30 AM").ToUniversalTime.Ticks
                mSelectedUser.TemporaryPassword = SysData.UofW.Settings.GetSingle("First_Admin_Temporary_Password").Value
                pnlMsg.Visible = True
                defaultUser = True

            Else
                defaultUser = False
                butUserAccessLevel.Locked = False
                pnlMsg.Visible = False
                permLevel = user.AccessLevelID
                If IsNumeric(user.AccessLevelID) And Convert.ToInt16(permLevel) > 0 Then
                    accessLevel = SysData.UofW.UserAccessLevels.GetSingleByID(permLevel, False).AccessLevelTitle
                Else
                    accessLevel = mSelectedUser.AccessLevelID.ToString
                End If
            End If

            ' Set the values of the buttons
            With mSelectedUser
                butUserName.AuxText = .Username
                mSelectedUser.Username = .Username
                butUserFullName.AuxText = .FullName
                mSelectedUser.FullName = .FullName
                butUserAccessLevel.AuxText = accessLevel
                mSelectedUser.AccessLevelID = permLevel
                butUserexpiry.AuxText = New daltaRaDateTime(New Date(mSelectedUser.ExpiryDate).ToLocalTime.ToString).GetDateOnlyString
                ' The far-future date is recognised by its date part "1/Jun/5001", and only
                ' together with access level 3. Any other account shows its real date.
                If butUserexpiry.AuxText = "1/Jun/5001 11:15:30 AM".Split(" ")(0) And mSelectedUser.AccessLevelID = 3 Then
                    butUserexpiry.AuxText = "Never Expires"
                End If
                butAutoLogoff.AuxText = .AutoLogOffPeriod.ToString
                mSelectedUser.AutoLogOffPeriod = .AutoLogOffPeriod
                ' don't write "Administrator" but "" since this is a mixed field depending on user type
                If defaultUser Then
                    butTempPWord.AuxText = ""
                Else
                    butTempPWord.AuxText = .TemporaryPassword
                End If
                mSelectedUser.TemporaryPassword = .TemporaryPassword
                ' display Set buttons based on User Status
                SetButtons(mSelectedUser)

                ' A stored password wrapped in "~" at both ends counts as reset, so Reset Password
                ' stays disabled.
                If .Password IsNot Nothing AndAlso .Password.StartsWith("~") And .Password.EndsWith("~") Then 'If passwords is reset set buttons
                    lblPWordStatus.Text = "Password has been reset"
                    lblPWordStatus.Visible = True
                    MyButFunc(EnumFuncButtons.ResetPW).Enabled = False
                Else
                    lblPWordStatus.Visible = False

                End If

                MyButFunc(EnumFuncButtons.SaveChanges).Enabled = False

                pnlButNewUser.Enabled = False
                Dim canEdit As Boolean = True
                If SuperUser() Then canEdit = False
                butUserName.Enabled = canEdit
                butUserFullName.Enabled = canEdit
                If defaultUser Then
                    butUserAccessLevel.Enabled = False
                    butTempPWord.Visible = False
                Else
                    butUserAccessLevel.Enabled = canEdit
                End If
                butUserexpiry.Enabled = canEdit
                butAutoLogoff.Enabled = canEdit
                showDeleteButton()
                LockUserAccountList(True)
                but_Menu(eMenuButs.FormatPW).Enabled = False
            End With

            ' Only an administrator may edit an administrator account. Otherwise the editor is
            ' closed straight away.
            If UserModel.IsAdmin(mSelectedUser.AccessLevelID) And Not UserModel.IsAdmin(ActiveSession.User.AccessLevelID) Then
                Messages.DispMsg("This User is an Administrator" & vbNewLine & "The currently logged-in user needs to be an Administrator to edit this user", "OK", Nothing)
                CloseUserInfo()
            Else

                ' Count the number of administrators that are active.
                ' There must always be an active administrator.
                Dim numActiveAdmins As Integer = 0
                ' Active administrators are counted across all listed accounts; the protected
                ' names are left out. If the selected account is the only one, it cannot be
                ' deactivated or renamed, and only auto-logoff stays editable. With two active
                ' administrators the account can be edited normally.
                For i = 0 To mUsers.Count - 1
                    If mUsers(i).Username <> "daltaRaSupport" And mUsers(i).Username <> "daltaRa Support" And mUsers(i).Username <> "DefaultUser" Then
                        If UserModel.IsAdmin(mUsers(i).AccessLevelID) And mUsers(i).Status = DbUser.EnumStatus.Active Then
                            numActiveAdmins += 1
                        End If
                    End If
                Next
                If UserModel.IsAdmin(mSelectedUser.AccessLevelID) Then EnableButton(butUserexpiry, False)
                If UserModel.IsAdmin(mSelectedUser.AccessLevelID) And mSelectedUser.Status = DbUser.EnumStatus.Active And numActiveAdmins <= 1 Then
                    ButReset.Visible = False
                    EnableButton(butUserName, False)
                    EnableButton(butUserFullName, False)
                    EnableButton(butUserAccessLevel, False)
                    EnableButton(butUserexpiry, False)
                    EnableButton(butAutoLogoff, True)
                    butTempPWord.Visible = False
                    MyButFunc(EnumFuncButtons.ResetPW).Enabled = False
                    Messages.DispMsg("This User is the last Administrator available" & vbNewLine & "You cannot deactivate it", "OK", Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' While an account is open, list buttons and scroll gestures are locked, so the selection
    ''' can't change underneath the editor.
    ''' </summary>
    Private Sub LockUserAccountList(status As Boolean)
        mScrollLocked = status
        For i As Integer = 0 To UserList.Count - 1
            UserList(i).Locked = status
        Next
    End Sub

    ''' <summary>
    ''' Copies only these fields. The password and modified date are never copied.
    ''' </summary>
    Private Sub CloneUserTo(toUser As DbUser, fromUser As DbUser)
        With toUser
            .Username = fromUser.Username
            .FullName = fromUser.FullName
            .AccessLevelID = fromUser.AccessLevelID
            .Status = fromUser.Status
            .ExpiryDate = fromUser.ExpiryDate
            .AutoLogOffPeriod = fromUser.AutoLogOffPeriod
            .TemporaryPassword = fromUser.TemporaryPassword
            .CanList = fromUser.CanList
        End With
    End Sub


    ''' <summary>
    ''' Sets the status text, the action button (Deactivate, Delete, Re-Activate or hidden) and
    ''' which fields are editable from the account status. Status 3 is Created, 7 is being created,
    ''' 5 Suspended, 6 Deactivated.
    ''' </summary>
    Private Sub SetButtons(ByRef userAccount As DbUser)
        Select Case userAccount.Status
            Case 1
                lblUserStatus.AuxText = "Active"
                ButReset.Text = "Deactivate"
                ButReset.Visible = True

                EnableButton(butUserName, False)
                EnableButton(butUserFullName, False)
                EnableButton(butUserAccessLevel, True)
                EnableButton(butUserexpiry, True)
                EnableButton(butAutoLogoff, True)

                butTempPWord.Visible = False
                MyButFunc(EnumFuncButtons.ResetPW).Enabled = True

            Case 2
                lblUserStatus.AuxText = "Expired"
                ButReset.Text = ""
                ButReset.Visible = False
                EnableButton(butUserName, False)
                EnableButton(butUserFullName, False)
                EnableButton(butUserAccessLevel, False)
                EnableButton(butUserexpiry, True)
                EnableButton(butAutoLogoff, False)
                butTempPWord.Visible = False
                MyButFunc(EnumFuncButtons.ResetPW).Enabled = True

            Case 3 'Created
                lblUserStatus.AuxText = "New"
                ButReset.Text = "Delete"
                ButReset.Visible = True

                EnableButton(butUserName, True)
                EnableButton(butUserFullName, True)
                EnableButton(butUserAccessLevel, True)
                EnableButton(butUserexpiry, True)
                EnableButton(butAutoLogoff, True)

                butTempPWord.Visible = True
                MyButFunc(EnumFuncButtons.ResetPW).Enabled = False

            Case 7 'Being created
                lblUserStatus.AuxText = "New"
                ButReset.Text = ""
                ButReset.Visible = False
                EnableButton(butUserName, True)
                EnableButton(butUserFullName, True)
                EnableButton(butUserAccessLevel, True)
                EnableButton(butUserexpiry, True)
                EnableButton(butAutoLogoff, True)

                butTempPWord.Visible = True
                MyButFunc(EnumFuncButtons.ResetPW).Enabled = False

            Case 5 'Suspended
                lblUserStatus.AuxText = "Suspended"
                ButReset.Text = "Re-Activate"
                ButReset.Visible = True
                EnableButton(butUserName, False)
                EnableButton(butUserFullName, False)
                EnableButton(butUserAccessLevel, False)
                EnableButton(butUserexpiry, False)
                EnableButton(butAutoLogoff, False)
                butTempPWord.Visible = False
                MyButFunc(EnumFuncButtons.ResetPW).Enabled = True

            Case 6 'Deactivated
                lblUserStatus.AuxText = "Deactivated"
                ButReset.Text = "Re-Activate"
                ButReset.Visible = True
                EnableButton(butUserName, False)
                EnableButton(butUserFullName, False)
                EnableButton(butUserAccessLevel, False)
                EnableButton(butUserexpiry, False)
                EnableButton(butAutoLogoff, False)
                butTempPWord.Visible = False
                MyButFunc(EnumFuncButtons.ResetPW).Enabled = False


            ' Status 4 sets no status text, so the label keeps what the previously shown account
            ' left. The expiry stays locked for administrators.
            Case 4
                ButReset.Text = "Re-Activate"
                ButReset.Visible = False
                EnableButton(butUserName, False)
                EnableButton(butUserFullName, False)
                EnableButton(butUserAccessLevel, True)
                EnableButton(butUserexpiry, IIf(UserModel.IsAdmin(mSelectedUser.AccessLevelID), False, True))
                EnableButton(butAutoLogoff, True)
                butTempPWord.Visible = True
                MyButFunc(EnumFuncButtons.ResetPW).Enabled = True

        End Select

        ' Status 4 is the reset state: the reset label shows and Reset Password is disabled
        ' whatever the case above set.
        If userAccount.Status = 4 Then 'If passwords is reset set buttons
            lblPWordStatus.Text = "Password has been reset"
            lblPWordStatus.Visible = True
            MyButFunc(EnumFuncButtons.ResetPW).Enabled = False
        Else
            lblPWordStatus.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' A disabled field is locked and drawn flat. Enabled fields get a fill and a border.
    ''' </summary>
    Private Sub EnableButton(ByRef listButton As but_ListButton, enable As Boolean)
        Select Case enable
            Case False
                With listButton
                    .ColorFillSolid = Color.Transparent
                    .BorderShow = False
                    .Locked = True
                End With

            Case True
                With listButton
                    .ColorFillSolid = Skin.List.Button
                    .BorderShow = True
                    .Locked = False
                End With

        End Select
    End Sub

    ''' <summary>
    ''' With no selection the info panel and the Default User message are hidden.
    ''' </summary>
    Private Sub SetUserInfoDisplay()
        If mSelectedUserIndex < 0 Then
            PnlUserInfoHolder.Visible = False
            pnlMsg.Visible = False
        Else
            PnlUserInfoHolder.Visible = True

        End If
    End Sub


    Private Sub ClearButtonList()
        If Not IsNothing(UserList) Then
            For Each b In UserList
                RemoveHandler b.GestureMove, AddressOf ScrollGesture
                RemoveHandler b.ButDoubleCLick, AddressOf ButList_DoubleClick
                RemoveHandler b.ButCLick, AddressOf ButList_Click
                RemoveHandler b.GestureStop, AddressOf Scrollreleased
                b.Parent = Nothing
                b.Dispose()
            Next
            UserList.Clear()
        End If
    End Sub

    Private Sub RemoveListItemButton(index As Integer)

        UserList(index).Parent = Nothing
        UserList(index).TagEx = Nothing

        UserList.RemoveAt(index)
    End Sub

    Private Sub DrawUserAccountPanel()

        ' The info panel is built once. Later calls only move the editor panel.
        Dim panelCornerRadius As Integer = pnlUserEditor.Corners.UpperRight
        ' Create the User Account information holder pane
        Dim pnlSettingsWidth As Integer = Sn(455)
        Dim pnlSettingsHeigth As Integer = pnlUserEditor.Height - panelCornerRadius * 2
        Dim pnlSettingsTop As Integer = pnlUserEditor.Top + panelCornerRadius
        ' Centres the editor and the info panel as a pair. With a 1920 page and unscaled widths
        ' 400 and 455: 960 - 427.5, about 532.
        pnlUserEditor.Left = SystemSettings.frmPageWidth / 2 - (Sn(400) + pnlSettingsWidth) / 2
        ' The info panel starts 40 pixels inside the editor's right edge, so the two panels
        ' overlap.
        Dim pnlSettingsLeft As Integer = pnlUserEditor.Left + pnlUserEditor.Width - Sn(40) - 1

        Dim pnlGutter = Sn(8)
        Dim pnlButtonGutter = Sn(7)

        If IsNothing(PnlUserInfoHolder) Then

            PnlUserInfoHolder = New pnl_SimplePanel
            With PnlUserInfoHolder
                .Visible = False
                .Parent = Me
                .BringToFront()
                Set_ListPanel_New(PnlUserInfoHolder, Skin.Panels.PanelColor)
                .Corners.All = 0
                .Corners.UpperRight = Skin.Panels.PanelCornerRadius
                .Corners.LowerRight = Skin.Panels.PanelCornerRadius
                .Top = pnlSettingsTop
                .Left = pnlSettingsLeft
                .Width = pnlSettingsWidth
                .Height = pnlSettingsHeigth
                .Font = eFont.Font("Calibri", Sn(14), FontStyle.Bold)
                .ForeColor = Color.White
                .TextAlign = ContentAlignment.TopCenter
                .TextMargin = New Padding(0, Sn(2), 0, 0)

            End With
            Dim buttonHeight As Integer = CInt(ListButheight * 0.7)

            Dim pnlHolder As New pnl_SimplePanel
            With pnlHolder
                .Visible = True
                .Parent = PnlUserInfoHolder
                .BringToFront()
                Set_ListPanel_New(pnlHolder, Skin.Tools.HLColor)

                .Corners.LowerLeft = Sn(20)
                .Corners.LowerRight = Sn(20)
                .Corners.UpperLeft = Sn(20)
                .Corners.UpperRight = Sn(20)
                .Top = Sn(10)
                .Left = 0
                .Width = PnlUserInfoHolder.Width - .Left - Sn(10)
                .Height = PnlUserInfoHolder.Height - .Top * 2
                .Font = eFont.Font("Calibri", Sn(14), FontStyle.Bold)
                .ForeColor = Color.White
                .TextAlign = ContentAlignment.TopCenter
                .TextMargin = New Padding(0, Sn(2), 0, 0)
            End With

            butUserFullName = New but_ListButton
            With butUserFullName
                .Parent = pnlHolder
                .Height = buttonHeight
                Set_VarsButton_New(butUserFullName)
                .Text = "  Full Name:"
                .Top = Sn(10)
                .Left = Sn(20)
                .Width = pnlHolder.Width - .Left * 2
                .AuxTextAlign = ContentAlignment.MiddleLeft
                .AuxSpacePercent = 70
                .CanLock = False
                .AuthTask = EnumPermission.daltaRa_3_Security_Users
                AddHandler .ButCLick, AddressOf ButUserFullName_Click
            End With
            butUserName = New but_ListButton
            With butUserName
                .Parent = pnlHolder
                .Height = buttonHeight
                Set_VarsButton_New(butUserName)
                .Text = "  Username:"
                .Top = butUserFullName.Top + butUserFullName.Height + pnlButtonGutter
                .Left = Sn(20)
                .Width = pnlHolder.Width - .Left * 2
                .AuxTextAlign = ContentAlignment.MiddleLeft
                .AuxSpacePercent = 70
                .CanLock = False
                .AuthTask = EnumPermission.daltaRa_3_Security_Users
                AddHandler .ButCLick, AddressOf ButUserName_Click
            End With

            lblUserStatus = New but_ListButton
            With lblUserStatus
                .Parent = pnlHolder
                .Height = buttonHeight
                Set_VarsButton_New(lblUserStatus)
                .ColorFillSolid = Skin.Tools.HLColor
                .BorderShow = False
                .HLStyle = but_ListButton.eHLStyle.None
                .Top = butUserName.Top + butUserName.Height + pnlButtonGutter
                .Left = Sn(20)
                .Width = pnlHolder.Width - .Left - Sn(200)
                .Text = "Account Status:"
                .AuxTextAlign = ContentAlignment.MiddleLeft
                .AuxSpacePercent = 100 - ((butUserName.Width * 0.3) / .Width) * 100
            End With

            lblPWordStatus = New pnl_SimplePanel
            With lblPWordStatus
                .Parent = pnlHolder
                .Text = "Password has been reset"
                .Height = CInt(buttonHeight / 2)
                Set_SimplePanel_New(lblPWordStatus)
                .BorderShow = False
                .Top = lblUserStatus.Top + lblUserStatus.Height + Sn(2)
                .Left = Sn(20)
                .Width = pnlHolder.Width - .Left - Sn(110)
                .Visible = True
            End With

            ButReset = New but_ListButton
            With ButReset
                .Parent = pnlHolder
                .Height = lblUserStatus.Height
                Set_ListButton_New(ButReset, but_ListButton.eStyle.Task)
                .Font = eFont.Font("Calibri", Sn(10), FontStyle.Regular)
                .Top = lblUserStatus.Top
                .Left = lblUserStatus.Left + lblUserStatus.Width + Sn(10)
                .AuxSpacePercent = 0
                .Width = pnlHolder.Width - .Left - Sn(15)
                .TextAlign = ContentAlignment.MiddleCenter
                .Text = "Re-Activate"
                .Enabled = False
                .AuthTask = (EnumPermission.daltaRa_3_Security_Users)
                AddHandler .ButCLick, AddressOf ButReset_Click
            End With


            butUserexpiry = New but_ListButton
            With butUserexpiry
                .Parent = pnlHolder
                .Height = buttonHeight
                Set_VarsButton_New(butUserexpiry)
                .AuxSpacePercent = 40
                .Text = "  Expiry Date:"

                .Top = lblPWordStatus.Top + lblPWordStatus.Height + pnlButtonGutter
                .Left = Sn(20)
                .Width = pnlHolder.Width - .Left * 2
                .CanLock = False
                .AuthTask = EnumPermission.daltaRa_3_Security_Users
                AddHandler .ButCLick, AddressOf dateclicked
                ' Click Date/Time button for drop-down calander
                ' Only today and future dates can be selected
            End With
            With dtp
                .Parent = butUserexpiry
                .Font = Skin.Editor.VarsEditor.Font
                .Left = butUserexpiry.Left + (butUserexpiry.Width / 3) + Sn(12)
                .Top = butUserexpiry.Top + (butUserexpiry.Height * 1.5)
                .Visible = True

                ' MinDate blocks past dates, so a user cannot be set to expire before today.
                .MinDate = Today
                .DropDownAlign = System.Windows.Forms.LeftRightAlignment.Left
                .BringToFront()
                .BackColor = Skin.DarkestGray
                .ForeColor = Skin.LightWhite
                .CalendarFont = eFont.Font("Calibri", Sn(12), FontStyle.Regular)
                .CalendarTitleBackColor = Skin.DarkestGray
                .CalendarTitleForeColor = Skin.LightWhite
                .CalendarForeColor = Skin.DarkBlue

                .CustomFormat = "dd/MMM/yyyy"
                .Format = DateTimePickerFormat.Custom
                AddHandler .MouseDown, AddressOf dateclicked
                AddHandler .CloseUp, AddressOf GetNewExpiryDate
            End With
            butAutoLogoff = New but_ListButton
            With butAutoLogoff
                .Parent = pnlHolder
                .Height = buttonHeight
                Set_VarsButton_New(butAutoLogoff)
                .Top = butUserexpiry.Top + butUserexpiry.Height + pnlButtonGutter
                .Left = Sn(20)
                .Text = "  Auto Logoff Period (minutes):"
                .Width = pnlHolder.Width - .Left * 2
                .CanLock = False
                .AuthTask = EnumPermission.daltaRa_3_Security_Users
                AddHandler .ButCLick, AddressOf ButAutoLogoff_Click
            End With

            butUserAccessLevel = New but_ListButton
            With butUserAccessLevel
                .Parent = pnlHolder
                .Height = buttonHeight
                Set_VarsButton_New(butUserAccessLevel)
                .Text = "  Access Level:"
                .Top = butAutoLogoff.Top + butAutoLogoff.Height + pnlButtonGutter
                .Left = Sn(20)
                .Width = pnlHolder.Width - .Left * 2
                .CanLock = False
                .AuthTask = EnumPermission.daltaRa_3_Security_Users
                AddHandler .ButCLick, AddressOf ButUserAccessLevel_Click
            End With

            butTempPWord = New but_ListButton
            With butTempPWord
                .Parent = pnlHolder
                .Height = buttonHeight
                Set_VarsButton_New(butTempPWord)
                .Text = "  Temporary Password:"
                .Top = butUserAccessLevel.Top + butUserAccessLevel.Height + pnlButtonGutter
                .Left = Sn(20)
                .Width = pnlHolder.Width - .Left * 2
                .CanLock = False
                .AuthTask = EnumPermission.daltaRa_3_Security_Users
                AddHandler .ButCLick, AddressOf ButTempPWord_Click
            End With


            ' Create the buttons holder pane
            pnlBut = New pnl_SimplePanel
            With pnlBut
                .Parent = pnlHolder
                Set_SimplePanel_New(pnlBut)
                .Height = CInt(Page_Menus_New.sbheight * 0.8)
                .Top = pnlHolder.Height - .Height - Sn(10)
                .Left = Sn(10)
                .Width = pnlHolder.Width - .Left * 2
                .Enabled = True
            End With

            lblLastLogin = New pnl_SimplePanel
            With lblLastLogin
                .Parent = pnlHolder
                .Text = "Password has been reset"
                .Top = lblUserStatus.Top + lblUserStatus.Height + Sn(2)
                .Height = pnlBut.Top - Sn(2) - .Top
                Set_SimplePanel_New(lblLastLogin)
                .BorderShow = False
                .Left = Sn(20)
                .Width = pnlHolder.Width - .Left - Sn(110)
                .Visible = False
            End With


            MyBut_func(EnumFuncButtons.ResetPW) = New ButtonProperties(50, False, "Reset Password", "Reset Password", _
                                                                           ButtonProperties.eHLStyle.Normal, EnumPermission.daltaRa_3_Security_Users)
            MyBut_func(EnumFuncButtons.SaveChanges) = New ButtonProperties(25, True, "Save", "Save", _
                                                                           ButtonProperties.eHLStyle.Normal, EnumPermission.daltaRa_3_Security_Users)
            MyBut_func(EnumFuncButtons.Close) = New ButtonProperties(25, True, "Close", "Close", _
                                                                           ButtonProperties.eHLStyle.Normal, EnumPermission.daltaRa_3_Security_Users)

            ' Slots 1 to 3: Reset Password, Save and Close.
            CreateMenuStrip_new(pnlBut, MyBut_func, MyButFunc, MeasureType.Percentage, EnumFuncButtons.ResetPW, EnumFuncButtons.Close, 0, 0, 0, 0, False)
            AddHandler MyButFunc(EnumFuncButtons.ResetPW).ButMouseUp, AddressOf ButFunc_Click
            AddHandler MyButFunc(EnumFuncButtons.Close).ButMouseUp, AddressOf ButFunc_Click
            AddHandler MyButFunc(EnumFuncButtons.SaveChanges).ButMouseUp, AddressOf ButFunc_Click

            ' Shown only while the Default User edits an account, just above the info panel.
            pnlMsg = New pnl_SimplePanel
            With pnlMsg
                .Parent = Me
                Set_SimplePanel_New(pnlMsg)
                .Height = Page_Menus_New.sbheight
                .Left = PnlUserInfoHolder.Left + Sn(30)
                .Top = PnlUserInfoHolder.Top - .Height - Sn(5)
                .Width = PnlUserInfoHolder.Width - Sn(60)
                .Visible = False
                .ForeColor = Skin.DarkestOrange
                .Text = "The 'Default User' can only create Accounts with the" & vbCrLf & "Access Level set to Administrator."
            End With

        End If

    End Sub

    Private Sub GetNewExpiryDate()

        Dim oldDate = mSelectedUser.ExpiryDate
        ' The picker's displayed text, in the "dd/MMM/yyyy" custom format, is parsed instead of
        ' its Value.
        Dim newDate As New daltaRaDateTime(dtp.AccessibilityObject.Value)

        ' The picked date is stored as local midnight converted to UTC ticks, matching how
        ' LoadUserAccounts reads it back.
        mSelectedUser.ExpiryDate = Date.Parse(newDate.GetStandardDateStringMidnight).ToUniversalTime.Ticks
        butUserexpiry.AuxText = dtp.AccessibilityObject.Value
        ' Giving an expired account a new date makes it Active again.
        If mSelectedUser.Status = DbUser.EnumStatus.Expired Then
            mSelectedUser.Status = DbUser.EnumStatus.Active
            SetButtons(mSelectedUser)
        End If
        ' Save is only reconsidered when the date actually changed.
        If mSelectedUser.ExpiryDate <> oldDate Then CanSave()
    End Sub

    Private Sub dateclicked(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' Alt+Down opens the picker's drop-down calendar, so one tap on the row shows the
        ' calendar.
        SendKeys.Send("%{DOWN}")
        dtp.Select()
    End Sub


    Private Sub Set_activeBut(sender As but_ListButton)
        sender.HLState = True
        Set_ActiveListBut(sender)
    End Sub

    Private Sub Set_DisActiveBut(sender As but_ListButton, Optional index As Integer = -1)
        With sender
            .HLState = False
            .BorderWidth = Sn(1)
            .BorderShow = True
            sender.LinkLineShow = False

        End With
    End Sub

    Public Sub ButList_DoubleClick(ByVal sender As Object, ByVal e As EventArgs)
    End Sub

    Private Sub ScrollGesture(sender As Object, XVal As Single, YVal As Single)
        If Not mScrollLocked Then
            DoScrollGesture(sender, UserList.Count, NumberOfVisButs, pnlList_Scroll, pnlListScrollHolder, _
                            LevelsUpArrow, LevelsDwnArrow, YVal)
        End If
    End Sub

    Private Sub Scrollreleased(sender As Object, e As MouseEventArgs)
        If Not mScrollLocked Then
            List_Topbut = DoScrollReleasedFile(UserList, pnlList_Scroll, UserList.Count, 0)
            SetListArrows(List_Topbut, NumberOfVisButs, UserList.Count)
        End If
    End Sub

    Private Sub ScrollMouse(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        ' Halves the wheel delta: one standard notch of 120 scrolls 60.
        Dim YVal As Integer = CInt(e.Delta / 2)
        ScrollGesture(sender, 0, YVal)
    End Sub

    ''' <summary>
    ''' Example: top 0, 7 visible and 8 in total gives 0 + 7 = 7 &lt; 8, so the down arrow is
    ''' enabled.
    ''' </summary>
    Private Sub SetListArrows(topbut As Integer, NoOfVisibleButs As Integer, Totalbuts As Integer)

        If topbut > 0 Then LevelsUpArrow.Enabled = True Else LevelsUpArrow.Enabled = False
        If topbut + NoOfVisibleButs < Totalbuts Then
            LevelsDwnArrow.Enabled = True
        Else
            LevelsDwnArrow.Enabled = False
        End If
    End Sub

    Private Sub DownListArrow_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs)

        ' When less than 1.3 rows remain below the holder, the list snaps to its last position
        ' instead of stepping one row.
        If pnlList_Scroll.Height + pnlList_Scroll.Top - (userButHeight * 1.3) < pnlListScrollHolder.Height Then
            pnlList_Scroll.Top = -1 * (pnlList_Scroll.Height - pnlListScrollHolder.Height)
            LevelsDwnArrow.Enabled = False
        Else
            pnlList_Scroll.Top -= userButHeight
        End If
        LevelsUpArrow.Enabled = True
    End Sub

    Private Sub UpListArrow_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' When less than 1.3 rows remain above, the list snaps to the top.
        If pnlList_Scroll.Top + (userButHeight * 1.3) >= 0 Then
            pnlList_Scroll.Top = 0
            LevelsUpArrow.Enabled = False
        Else
            pnlList_Scroll.Top = pnlList_Scroll.Top + userButHeight
        End If


        LevelsDwnArrow.Enabled = True
    End Sub


    Public Sub ButFunc_Click(ByVal sender As but_SimpleButton, ByVal e As EventArgs)
        Try
            ' Find out which button the user has pressed.
            Dim userAccount As String
            If IsNothing(mSelectedUser) Then userAccount = "New User" Else userAccount = mSelectedUser.Username


            ' The Tag comes from the second text given to ButtonProperties, e.g. "Save Format", so
            ' the Case strings must match those exactly.
            Select Case sender.Tag
                Case "Create New User Account"

                    AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.CreateRecord.ToString, sender.Text)
                    CreateNewUser()


                Case "Reset Password"
                    mSelectedUser.Status = DbUser.EnumStatus.PasswordReset
                    SetButtons(mSelectedUser)
                    CanSave()

                Case "Save"


                    AuditTrailsModel.ReportAction("Save Record", userAccount, EnumAuditEventLabel.SaveRecord.ToString, userAccount)

                    SaveUserChanges()
                    CloseUserInfo()
                    CType(AppGlobals.ActiveForm_AsObject, Form).Refresh()


                Case "Close"
                    AuditTrailsModel.ReportAction("Close Record", userAccount, EnumAuditEventLabel.CloseRecord.ToString, userAccount)

                    CloseUserInfo()
                Case "Close Format"
                    ' Closing without saving leaves the stored format unchanged. The PW fields are
                    ' reset when the pane next opens.
                    pnlFormatEditor.Visible = False
                    but_Menu(eMenuButs.FormatPW).Enabled = True
                    pnlUserEditor.Enabled = True
                Case "Save Format"
                    ' Built as length, "-", then one marker per required class. For example,
                    ' length 8 with lower case and number gives "8-a0".
                    Dim PWFormat As String = PWlength & "-" & PWLower & PWUpper & PWNumber & PWChar

                    Dim sFormat = SysData.UofW.Settings.GetSingle("UPWFormat")
                    sFormat.Value = PWFormat
                    SysData.UofW.Settings.SaveChanges()
                    Messages.DispMsg("Password format changes were saved successfully.", "OK", Nothing)
                    pnlFormatEditor.Visible = False
                    but_Menu(eMenuButs.FormatPW).Enabled = True
                    pnlUserEditor.Enabled = True

                ' The Tags "Lower", "Upper", "Number" and "SChar" match the SettingIDs set in
                ' CreatePasswordFormats. A "Yes" reply turns the class's marker on, and any other
                ' reply turns it off.
                Case Else '  we have the formatcomposition

                    Dim newParent As Control = sender.Parent
                    Dim newValueStr As String = "0"
                    'Scan to find and change the current settings.
                    Select Case CStr(sender.Tag)
                        Case "Lower"
                            If sender.Text = "Yes" Then
                                PWLower = "a"
                            Else
                                PWLower = ""
                            End If
                        Case "Upper"
                            If sender.Text = "Yes" Then
                                PWUpper = "A"
                            Else
                                PWUpper = ""
                            End If
                        Case "Number"
                            If sender.Text = "Yes" Then
                                PWNumber = "0"
                            Else
                                PWNumber = ""
                            End If
                        Case "SChar"
                            If sender.Text = "Yes" Then
                                PWChar = "@"
                            Else
                                PWChar = ""
                            End If
                    End Select

                    ' Every other button in the same parent is un-highlighted, so only the pressed
                    ' button stays lit.
                    For Each settingButton As but_SimpleButton In newParent.Controls
                        If settingButton.Text <> sender.Text Then
                            settingButton.HLState = False
                        End If
                    Next
                    sender.HLState = True

            End Select

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    Public Sub NumericEdit_Click(ByVal sender As but_ListButton, ByVal e As EventArgs)
        sender.HLState = True

        Dim tmp = sender.Text
        Dim orig As String = sender.AuxText
        Dim range As String = ""
        Dim descr As String = ""
        Dim tmp2 As String = orig

        ' Only the minimum length setting gets the "4 - 49" range. It is found by its description
        ' text.
        If tmp.Contains(minimumPasswordLengthSettingDescription) Then
            range = "4 - 49"
        End If

        KB_Numeric.Display(Me, Nothing, True, tmp, orig, range, descr, EnumDataType.Numeric, eEntryMode.FromBottom, False, "", "", -1, Nothing, False, Nothing)
        KB_Numeric.ShowDialog(Me)
        sender.HLState = False

        BringHideHeaderFormToFrontIfLocked()
        If SoftwareLocked(True) Then Exit Sub
        ' An empty or unchanged reply is ignored. Only the Length setting updates PWlength.
        If Msg.dialogMessage <> "" And Msg.dialogMessage <> tmp2 Then
            sender.AuxText = Msg.dialogMessage
            If CStr(sender.Tag) = "Length" Then
                PWlength = sender.AuxText
            End If
        End If

    End Sub

    Private Sub CloseUserInfo()
        Dim deletingItem As Integer = -1
        ' Is the user account that was being created or edited being closed with some important items undefined, or not saved?
        If Not UserAccountHasBeenSaved(mSelectedUser) Then
            deletingItem = mSelectedUserIndex
        End If
        If Not UserAccountIsComplete(mSelectedUser) Then
            deletingItem = mSelectedUserIndex
        End If
        ' mSelectedUserIndex still equals this button's index, so HighLightUser takes its deselect
        ' branch. That clears the highlight, hides the info panel and unlocks the list. The
        ' unsaved/incomplete checks above must run first, while mSelectedUser is still set.
        HighLightUser(CType(UserList(mSelectedUserIndex), but_ListButton))
        ' This closes the user information panel on the right so we deselect the users buton in the list of users.
        If deletingItem > -1 Then
            UserList(deletingItem).Visible = False
            UserList.RemoveAt(deletingItem)
            mUsers.RemoveAt(deletingItem)
        End If
        ' The list is reloaded from the database. Whatever was removed above is rebuilt from
        ' stored data, so an unsaved placeholder vanishes and a stored account comes back.
        DrawUserAccountList(True)
        ' Roll user list to top to avoid blank buttons

        DoGestureStop_V(pnlList_Scroll, 0)
        mSelectedUser = Nothing
        mSelectedUserIndex = -1

        SetUserInfoDisplay()

        pnlButNewUser.Enabled = True
        LockUserAccountList(False)


    End Sub

    ''' <summary>
    ''' Complete means a non-empty full name and user name, an auto-logoff of at least 1 minute and
    ''' a non-zero access level.
    ''' </summary>
    Private Function UserAccountIsComplete(User As DbUser) As Boolean
        ' Checks If User Name, expiry date and auto logoff  times are set

        Dim isComplete As Boolean = True
        If User.FullName = String.Empty Then isComplete = False
        If User.Username = String.Empty Then isComplete = False
        If User.AutoLogOffPeriod < 1 Then isComplete = False
        If User.AccessLevelID = 0 Then isComplete = False
        Return isComplete

    End Function

    ''' <summary>
    ''' Checks the repository by full name, not by user name.
    ''' </summary>
    Private Function UserAccountHasBeenSaved(user As DbUser) As Boolean

        If SysData.UofW.UserRepository.ContainsUserFullName(user.FullName) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The new entry gets a 7-day expiry and a "..." placeholder button, then opens straight in the
    ''' editor.
    ''' </summary>
    Private Sub CreateNewUser()

        ' The Default User is warned first but may still go on to create the account.
        If defaultUser Then
            ' user is default user, display message
            Dim message As String = "As the 'Default User' you are only permitted to create" & vbCrLf
            message += "User Accounts with the Access Level set to Administrator." & vbCrLf & vbCrLf
            message += "The 'Default User' will not be active while User Accounts" & vbCrLf
            message += "requiring password logins are being used" & vbCrLf & vbCrLf
            message += "When the User Account is created log-out as the Default User from the Main Menu"
            FrmDialog.DisplayMessage(message, "OK", Nothing, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
            FrmDialog.ShowDialog()
        End If
        Dim newUser As New DbUser
        newUser.Status = DbUser.EnumStatus.Creating
        Dim dtn As New daltaRaDateTime
        newUser.ExpiryDate = Date.Parse(dtn.CreateFutureDate_Days(7)).ToUniversalTime.Ticks
        mUsers.Add(newUser)

        Dim newListButton As New but_ListButton
        UserList.Add(newListButton)

        Dim index As Integer = UserList.Count - 1
        DrawUserListBut(index, Nothing)

        If index >= NumberOfVisButs Then
            ' This scrolls so the new button is the last visible row. For example, index 9 with
            ' 52-pixel buttons: 468 - 6 × 52 = 156.
            Dim scrollTop As Integer = UserList(index).Top - ((NumberOfVisButs - 1) * UserList(index).Height)
            DoGestureStop_V(pnlList_Scroll, scrollTop)
        End If

        HighLightUser(CType(UserList(index), but_ListButton))
    End Sub

    ''' <summary>
    ''' Administrator accounts always get the far-future expiry here, whatever was shown in the
    ''' editor.
    ''' </summary>
    Private Sub SaveUserChanges()

        ' Save the changes to this user.

        ' Administrator accounts never expire, so set the expiry to a very distant date.
        If UserModel.IsAdmin(mSelectedUser.AccessLevelID) Then mSelectedUser.ExpiryDate = Date.Parse("1/Jun/5001 11:15:30 AM").ToUniversalTime.Ticks

        Dim userName As String = mSelectedUser.Username
        Dim origName As String = userName
        If mSelectedUserIndex <> -1 AndAlso Not IsNothing(UserList(mSelectedUserIndex).TagEx) Then
            origName = CType(UserList(mSelectedUserIndex).TagEx, DbUser).Username
        End If

        ' A new account changes from being created to Created and is added. Any other account
        ' updates the stored record with its original user name, which is added again if it is gone.
        If mSelectedUser.Status = DbUser.EnumStatus.Creating Then
            ' Complete the initial create of this user.
            mSelectedUser.Status = DbUser.EnumStatus.Created
            ' Add the user to the user repository.
            SysData.UofW.UserRepository.Add(mSelectedUser)
        Else
            ' Find the user with the original user name.
            Dim did As DbUser = SysData.UofW.UserRepository.GetSingle(origName)
            Dim listIndex As Integer = CInt(GetIndexForUserAccountsByUserName(origName))
            If Not IsNothing(did) AndAlso origName <> userName Then
                ' The user name is the record's key, so a renamed account replaces its old record.
                SysData.UofW.UserRepository.Delete(did)
                did = Nothing
            End If
            If IsNothing(did) Then
                ' The user might have been removed/deleted already?
                did = UserModel.NewAccount
                ' Copy the details of the selected user into this.
                CloneUserTo(did, mSelectedUser)
                ' Add the user details via the User Repository
                SysData.UofW.UserRepository.Add(did)
                If listIndex <> -1 AndAlso origName <> userName Then mUsers(listIndex) = did
            Else
                ' Copy the details of the selected user into the record with this user name.
                CloneUserTo(did, mSelectedUser)
            End If
        End If

        Try
            ' Save the changes to the user list.
            SysData.UofW.UserRepository.SaveChanges()
            ' CreateNewUser added a placeholder to mUsers with an empty user name. If it is still
            ' there, the saved data is copied into that entry rather than looked up by the new
            ' name.
            If mSelectedUser.Status = DbUser.EnumStatus.Created Then
                ' User account has been newly "saved"

                If GetIndexForUserAccountsByUserName("") <> -1 Then
                    userName = ""

                End If
            End If

            ' Saved here means the repository holds an account with this full name. Full names are
            ' kept unique in ButUserFullName_Click, so this identifies the account.
            If UserAccountHasBeenSaved(mSelectedUser) Then
                ' Update the user on record m Users List.
                CloneUserTo(mUsers(CInt(GetIndexForUserAccountsByUserName(userName))), mSelectedUser)

                ' If the edited account is the one logged in, permissions are reloaded at once for
                ' its new access level.
                If ActiveSession.User.Username = mSelectedUser.Username Then
                    Authority.LoadPermissions(mSelectedUser.AccessLevelID)
                End If
                ShowMessage(String.Format("User '{0}' was saved successfully!", mSelectedUser.Username))
            Else
                ' Remove the user from the user list.
                mUsers.RemoveAt(CInt(GetIndexForUserAccountsByUserName(userName)))
            End If
        Catch ex As Exception
            ' On failure the entry is removed by its current user name. CloseUserInfo then reloads
            ' the list from the database.
            Dim failedIndex As Integer = CInt(GetIndexForUserAccountsByUserName(mSelectedUser.Username))
            If failedIndex <> -1 Then mUsers.RemoveAt(failedIndex)
            ShowMessage(String.Format("Failed to save changes to user '{0}'." & vbCrLf & "Error: {1}", mSelectedUser.Username, ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Stamps ModifiedDate only on named accounts marked as changed, saves the whole repository and
    ''' reports failure as False.
    ''' </summary>
    Private Function SaveUserAccounts() As Boolean
        Try
            For Each user In mUsers
                If Not String.IsNullOrEmpty(user.Username) Then
                    If user.HasChanges Then
                        Dim dateNow As New daltaRaDateTime
                        user.ModifiedDate = Date.Parse(dateNow.GetStandardDateString(False)).ToUniversalTime.Ticks
                    End If
                End If
            Next
            mUserRepository.SaveChanges()
            MyButFunc(EnumFuncButtons.SaveChanges).Enabled = False
            Return True
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
            Return False
        End Try
    End Function

    Private Function UserNameExists(userName As String) As Boolean
        For i As Integer = 0 To mUsers.Count - 1
            If Unify(mUsers(i).Username) = userName Then Return True
        Next
        Return False
    End Function

    Private Function UserFullNameExists(userFullName As String) As Boolean
        For i As Integer = 0 To mUsers.Count - 1
            If Unify(mUsers(i).FullName) = userFullName Then Return True
        Next
        Return False
    End Function


    Public Function IsLoggedInUser(userName As String) As Boolean
        Return Unify(userName) = Unify(ActiveSession.User.Username)
    End Function

    ''' <summary>
    ''' Returns the index of the user account with this user name in the list of users
    ''' </summary>
    ''' <param name="userName"></param>
    ''' <returns>object - Index or -1 if not found</returns>
    ''' <remarks></remarks>
    Private Function GetIndexForUserAccountsByUserName(userName As String) As Object
        Dim index As Integer = 0
        For Each user In mUsers
            If user.Username = userName Then
                Return index
            End If
            index += 1
        Next
        Return -1
    End Function

    Private Sub ButReset_Click(sender As but_ListButton, e As System.EventArgs)
        Try
            Select Case sender.Text
                Case "Deactivate"

                    ' The logged-in account cannot deactivate itself.
                    If IsLoggedInUser(mSelectedUser.Username) Then
                        Messages.DispMsg("This User is the currently logged-in" & vbNewLine & "This User must log-out before performing this operation", "OK", Nothing)
                        Exit Select
                    End If
                    mSelectedUser.Status = DbUser.EnumStatus.Deactivated 'deactivated
                    SetButtons(mSelectedUser)
                Case "Re-Activate"
                    'Changed to set the status to changed if user has been deactivated or suspended
                    Dim userName = mSelectedUser.Username

                    ' Re-activating an account with no stored password returns it to Created,
                    ' otherwise Active. This needs the account to be in mUsers.
                    If mUsers(CInt(GetIndexForUserAccountsByUserName(userName))).Password = "" Then
                        mSelectedUser.Status = DbUser.EnumStatus.Created
                    Else
                        mSelectedUser.Status = DbUser.EnumStatus.Active
                    End If
                    SetButtons(mSelectedUser)

                Case "Delete"
                    If DeleteSelectedUserAccount() Then
                        mSelectedUser = Nothing
                        DrawUserAccountList(True)

                        ' Scrolling back to the top is only needed when there are more buttons
                        ' than fit in the holder.
                        If UserList.Count > 6 Then
                            DoGestureStop_V(pnlList_Scroll, 0)
                        End If
                        mSelectedUserIndex = -1
                        SetUserInfoDisplay()
                        pnlButNewUser.Enabled = True
                        but_Menu(eMenuButs.FormatPW).Enabled = True
                    End If
            End Select
            ' Any action that leaves an account selected rechecks whether Save can be enabled.
            If Not IsNothing(mSelectedUser) Then CanSave()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Function DeleteSelectedUserAccount() As Boolean
        Try
            Dim userName = mSelectedUser.Username
            If userName <> "daltaRaSupport" And userName <> "daltaRa Support" And userName <> "DefaultUser" Then   ' Protected user accounts cannot be deleted
                ' Only Created accounts can be deleted. Other statuses fall through and return
                ' False.
                If mSelectedUser.Status = DbUser.EnumStatus.Created Then
                    Dim deleteUserSuccess As Boolean = True
                    Try
                        Dim user As DbUser = mUserRepository.GetSingle(userName)
                        mUserRepository.Delete(user)
                    Catch ex As Exception
                        ShowMessage(String.Format("Deletion of user account '{0}' failed!", userName))
                        deleteUserSuccess = False
                    End Try
                    ' Save runs even when the delete threw. The lists are only trimmed and the
                    ' audit entry written when both succeed.
                    Dim saveUserSuccess = SaveUserAccounts()
                    If deleteUserSuccess AndAlso saveUserSuccess Then
                        ' Remove the user from the user list and from the local variable
                        mUsers.RemoveAt(CInt(GetIndexForUserAccountsByUserName(userName)))
                        UserList.RemoveAt(mSelectedUserIndex)
                        AuditTrailsModel.ReportAction("Delete Action", "Users", EnumAuditEventLabel.DeleteAction.ToString, userName)
                        Return True
                    ElseIf Not saveUserSuccess Then
                        ShowMessage(String.Format("Removal of user account '{0}' from database failed!", userName))
                    End If
                End If
            End If
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
        Return False
    End Function

    Private Sub ShowMessage(message As String)
        DebugHelper.WriteDebugError(message)
        FrmDialog.DisplayMessage(message, "Ok", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)
        FrmDialog.ShowDialog(Me)
    End Sub

    ''' <summary>
    ''' Account names must stay unique among all loaded accounts, including the protected ones.
    ''' </summary>
    Private Sub ButUserName_Click(ByVal sender As but_ListButton, ByVal e As EventArgs)
        Try


            Dim origValue As String = sender.AuxText
            ' Gives 99: the length inside "nvarchar(100)" minus one.
            Dim maxLen As Integer = Convert.ToInt32("nvarchar(100)".Split("(")(1).Trim(")") - 1)
            Highlightbut(sender, True)
            ' The keypad is shown again until the name is unique, the reply is empty or unchanged,
            ' or the duplicate prompt is cancelled.
            Do
                KB_Alpha.Display(MyOwner, sender, True, "Enter a User Name for this Account", sender.AuxText, KB_Enter.AlphaEntry, "Enter", Nothing, maxLen, False, False, ScrollBars.None, 14, 3)
                KB_Alpha.ShowDialog(Me)
                BringHideHeaderFormToFrontIfLocked()
                If SoftwareLocked(True) Then
                    Highlightbut(sender, False)
                    Exit Sub
                End If
                ' check so that the username don't already exsist
                If Msg.dialogMessage <> "" And Msg.dialogMessage <> origValue Then
                    ' Names are compared in their Unify form on both sides; UserNameExists unifies
                    ' the stored names itself.
                    If Not UserNameExists(Unify(Msg.dialogMessage)) Then
                        Exit Do
                    Else
                        Messages.DispMsg("User name '" & Msg.dialogMessage & "' already exists" & vbCrLf & "Press 'OK' to re-enter a User Name or Cancel to quit", "OK|Cancel", Nothing)
                        If Msg.dialogReply = System.Windows.Forms.DialogResult.Cancel Then sender.HLState = False : Exit Sub
                    End If
                Else
                    Highlightbut(sender, False)
                    Exit Sub
                End If
            Loop
            butUserName.AuxText = Msg.dialogMessage
            mSelectedUser.Username = Msg.dialogMessage
            AuditTrailsModel.ReportAction("Edit Record", sender.Text, EnumAuditEventLabel.EditRecord.ToString, sender.Text, origValue, mSelectedUser.Username)

            CanSave()
            ' Only an account in Created status has its list button text updated to match.
            If mSelectedUser.Status = DbUser.EnumStatus.Created Then
                UserList(mSelectedUserIndex).AuxText = mSelectedUser.Username
            End If
            Highlightbut(sender, False)
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub


    Private Sub ButUserFullName_Click(ByVal sender As but_ListButton, ByVal e As EventArgs)
        Try


            Dim origValue As String = sender.AuxText
            Dim maxLen As Integer = Convert.ToInt32("nvarchar(100)".Split("(")(1).Trim(")") - 1)
            Highlightbut(sender, True)
            Do ' We need to stay in this loop untill we enter somethin different then what is in the text box
                KB_Alpha.Display(MyOwner, sender, True, "Enter your Full Name", sender.AuxText, KB_Enter.AlphaEntry, "Enter", Nothing, maxLen, False, False, ScrollBars.None, 14, 3)

                KB_Alpha.ShowDialog(Me)
                BringHideHeaderFormToFrontIfLocked()
                If SoftwareLocked(True) Then
                    Highlightbut(sender, False)
                    Exit Sub
                End If
                ' check so that the User Full Name doesn't already exist
                If Msg.dialogMessage <> "" And Msg.dialogMessage <> origValue Then
                    If Not UserFullNameExists(Unify(Msg.dialogMessage)) Then
                        Exit Do
                    Else
                        Messages.DispMsg("User Full Name '" & Msg.dialogMessage & "' already exists" & vbCrLf & "Press 'OK' to re-enter a User Full Name or Cancel to quit", "OK|Cancel", Nothing)
                        If Msg.dialogReply = System.Windows.Forms.DialogResult.Cancel Then sender.HLState = False : Exit Sub
                    End If
                Else
                    Highlightbut(sender, False)
                    Exit Sub

                End If
            Loop
            butUserFullName.AuxText = Msg.dialogMessage
            mSelectedUser.FullName = Msg.dialogMessage
            ' As with user names, only a Created account's list text follows the edit.
            If mSelectedUser.Status = DbUser.EnumStatus.Created Then
                UserList(mSelectedUserIndex).Text = mSelectedUser.FullName
            End If
            AuditTrailsModel.ReportAction("Edit Record", sender.Text, EnumAuditEventLabel.EditRecord.ToString, sender.Text, origValue, mSelectedUser.FullName)

            CanSave()
            Highlightbut(sender, False)
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Sub ButAutoLogoff_Click(ByVal sender As but_ListButton, ByVal e As EventArgs)
        Try


            ' Write the currently displayed value to a variable.
            Dim origValue As String = sender.AuxText
            ' Highlight the button
            Highlightbut(sender, True)
            ' Open a Numeric keyboard for this target button
            KB_Numeric.Display(MyOwner, sender, True, "Enter the Auto Log off time for this Account", sender.AuxText, "1 - 600", "Minutes", EnumDataType.WholeNumber, eEntryMode.FromBottom, False, "", "", -1, Nothing, False, Nothing)
            KB_Numeric.ShowDialog(Me)

            BringHideHeaderFormToFrontIfLocked()
            If SoftwareLocked(True) Then
                Highlightbut(sender, False)
                Exit Sub
            End If
            ' if we get a new text do the code 
            If Msg.dialogMessage <> "" And Msg.dialogMessage <> origValue Then
                butAutoLogoff.AuxText = Msg.dialogMessage
                ' The keypad is given the range "1 - 600" minutes. The reply must convert to an
                ' integer.
                mSelectedUser.AutoLogOffPeriod = CInt(Msg.dialogMessage)
                AuditTrailsModel.ReportAction("Edit Record", sender.ToString, EnumAuditEventLabel.EditRecord.ToString, sender, origValue, mSelectedUser.FullName)

                CanSave()
            End If
            Highlightbut(sender, False)
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    Private Sub ButUserAccessLevel_Click(ByVal sender As but_ListButton, ByVal e As EventArgs)
        Try


            Dim origValue As String = sender.AuxText
            Highlightbut(sender, True)

            ' Get a reference to the list of access levels.
            Dim accessLevels As IEnumerable(Of DbUserAccessLevel) = SysData.UofW.UserAccessLevels.GetAll
            ' Only show active user privileges, excluding any that are STRICTLY reserved for Administrator level use
            Dim activeAccessLevels As List(Of DbUserAccessLevel) = (From x In accessLevels
                                                                    Where x.Visible).ToList

            Dim accessLevelList As New List(Of String)

            ' Administrator levels are offered only when the logged-in account is an
            ' administrator. The session account is looked up in mUsers, so it must be loaded
            ' there.
            For i As Integer = 0 To activeAccessLevels.Count - 1
                If activeAccessLevels(i).Visible Then
                    Dim uname = ActiveSession.User.Username
                    'Just admins access levels hide/visable all added access levels (data from access level)
                    If UserModel.IsAdmin(mUsers(CInt(GetIndexForUserAccountsByUserName(uname))).AccessLevelID) Then
                        accessLevelList.Add(activeAccessLevels(i).AccessLevelTitle.ToString)
                    Else
                        If Not UserModel.IsAdmin(activeAccessLevels(i).AccessLevelID) Then
                            accessLevelList.Add(activeAccessLevels(i).AccessLevelTitle.ToString)
                        End If
                    End If

                End If
            Next

            Dim opt As New DropDownList

            With opt
                .ListItems = accessLevelList
                .Selection = sender.AuxText
                .VisibleButtons = 3
                .ButHeight = Sn(40)
                .HeaderText = String.Empty
                .ExitButtons = "Exit"
                .FuncButWidthPercent = 40
                .SelectType = DropDownList.SelectionType.SelectAndExit
                .ExitButtonsPos = ButtonDirection.Right
                .ExitButtonsTopGutter = Sn(15)
                .LoadForm(Me, CInt(sender.Width * 0.7), sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right, "", False)
            End With

            ' Ensure s screen is used for returning values
            Msg.dialogMessage = String.Empty

            ' Msg.dialogMessage was cleared just above, so closing the list without choosing
            ' leaves it empty and nothing changes.
            opt.ShowDialog(Me)


            If Msg.dialogMessage <> "" Then
                ' The reply has the form "SELECT|title". Only a SELECT reply changes the level.
                If GetSplit(0, Msg.dialogMessage, "|", False).ToUpper = "SELECT" Then
                    butUserAccessLevel.AuxText = GetSplit(1, Msg.dialogMessage, "|", False)

                    mSelectedUser.AccessLevelID = UserModel.ReturnPermissionLevel(butUserAccessLevel.AuxText)

                    ' Choosing an administrator level locks the expiry and shows Never Expires.
                    If UserModel.IsAdmin(mSelectedUser.AccessLevelID) Then
                        EnableButton(butUserexpiry, False)
                        butUserexpiry.AuxText = "Never Expires"
                    Else
                        EnableButton(butUserexpiry, True)
                        Dim relevantDate As String = New daltaRaDateTime(New Date(mSelectedUser.ExpiryDate).ToLocalTime.ToString).GetDateOnlyString
                        ' When leaving the administrator level, a far-future expiry is replaced by
                        ' a date 7 days from now.
                        If relevantDate = "1/Jun/5001 11:15:30 AM".Split(" ")(0) Then
                            Dim expDate = Date.Now.AddDays(7).ToLocalTime
                            butUserexpiry.AuxText = New daltaRaDateTime(expDate.ToString).GetDateOnlyString
                            mSelectedUser.ExpiryDate = expDate.ToUniversalTime.Ticks
                        Else
                            butUserexpiry.AuxText = New daltaRaDateTime(New Date(mSelectedUser.ExpiryDate).ToLocalTime.ToString).GetDateOnlyString
                        End If
                    End If

                    AuditTrailsModel.ReportAction("Edit Record", sender.Text, EnumAuditEventLabel.EditRecord.ToString, sender.Text, origValue, mSelectedUser.AccessLevel)
                    CanSave()
                End If
            End If
            Highlightbut(sender, False)
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    Private Sub ButTempPWord_Click(ByVal sender As but_ListButton, ByVal e As EventArgs)
        Try


            Dim origValue As String = sender.AuxText
            ' Gives 49 from "nvarchar(50)".
            Dim maxLen As Integer = Convert.ToInt32("nvarchar(50)".Split("(")(1).Trim(")") - 1)
            Highlightbut(sender, True)

            KB_Alpha.Display(MyOwner, sender, True, "Enter a Temporary Password for this Account", sender.AuxText, KB_Enter.PWord, "Enter", Nothing, maxLen, False, True, ScrollBars.None, 14, 3)
            KB_Alpha.ShowDialog(Me)
            BringHideHeaderFormToFrontIfLocked()
            If SoftwareLocked(True) Then
                Highlightbut(sender, False)
                Exit Sub
            End If

            ' if we get a new text do the code 
            If Msg.dialogMessage <> origValue Then
                ' There is no empty check here, so an empty reply clears the temporary password.
                butTempPWord.AuxText = Msg.dialogMessage

                Dim dbPW = TelroLix.Security.PasswordManager.Instance

                mSelectedUser.TemporaryPassword = Msg.dialogMessage

                ' The audit entry masks both old and new values, so the temporary password never
                ' reaches the audit trail.
                AuditTrailsModel.ReportAction("Edit Record", sender.Text, EnumAuditEventLabel.EditRecord.ToString, sender.Text, "********", "********")
                CanSave()
            End If
            Highlightbut(sender, False)
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

End Class
