' Runs the touch-driven login dialog, which checks users against the user repository and then
' fills the shared ActiveSession with the account's details. LoadForm picks one of several modes:
' option menu, startup login, unlock, electronic signature or default user. Each mode builds its
' panels and buttons in code, and a chosen username goes through UserSelected, which reads the
' account status and decides which password fields to show. The bottom action buttons are rebuilt
' by DrawMainFuncButs and enabled by UpdateMainFuncButs. Text entry goes through the modal
' on-screen keyboard and drop-down lists, which return their result in the shared
' Msg.dialogMessage, so each handler reads and clears it right after ShowDialog. Password checks
' count failed attempts and can suspend or expire the account, and a successful login ends in
' DoSysLogin, which loads permissions, starts the lock timer and writes the audit trail.
#Region "Imports"

Imports daltaRa.Connectivity
Imports System.Text
Imports System.ComponentModel
Imports daltaRa.Common
Imports daltaRa.Data.SysData
Imports daltaRa.Data
Imports daltaRa.Database
Imports daltaRa.PresentationLayer
Imports daltaRa.ApplicationLayer
Imports daltaRa.PresentationLayer.Debug
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Categories

Imports daltaRa.Presentation.RFTD


Imports TelroLix.Security

#End Region

Public Class LogIn

#Region "Enums"

    ''' <summary>
    ''' Mode of the dialog, chosen by the caller in LoadForm and changed by several Show routines;
    ''' DrawMainFuncButs, UpdateMainFuncButs and the click handlers all branch on it, so a new mode
    ''' needs a case in each of them.
    ''' </summary>
    Public Enum EnumLoginType
        Login = 0
        UnLockInterface = 1
        ChangePassword = 2
        ShowLoginDetails = 3
        StartupLogin = 4
        ElectronicSignature = 5
        DefaultUserLogin = 6
    End Enum

    ''' <summary>
    ''' Indexes into but_list for the option menu; the values 0 to 4 line up with the order of
    ''' OptionList in DisplayOptionsList, so reordering either one changes which button the enable
    ''' rules there act on.
    ''' </summary>
    Private Enum Options
        Login = 0
        Change
        Lock
        Details
        _exit
    End Enum

#End Region

#Region "Constants"

    ' Maximum available characters for the 'Additional comments' text box.
    Public Const MAX_CHARS_ADDITIONAL_COMMENTS As Integer = 199
#End Region


#Region "Form and async"

#Region "Form Variables"

    ''' <summary>
    ''' pnlBase holds the user header strip (pnlUser with its image) and pnlOptionButtons for the
    ''' option menu; pnlLogIn, built separately by LoadLoginButs, holds the login entry controls and
    ''' is shown instead of pnlBase in every login mode.
    ''' </summary>
    Private pnlUser As pnl_SimplePanel
    Private pnlUserImage As pnl_SimplePanel
    Public pnlBase As pnl_SimplePanel = Nothing
    Private pnlOptionButtons As pnl_SimplePanel
    Private pnlLogIn As pnl_SimplePanel
    Private pnlDetails As pnl_SimplePanel

    Private pnlHeader As pnl_SimplePanel

    ''' <summary>
    ''' butUserEntry shows the chosen username in its AuxText and opens the keyboard on mouse-up;
    ''' butListDown is the arrow drawn inside it that opens the user drop-down.
    ''' </summary>
    Private butUserEntry As but_ListButton
    Private butListDown As but_SimpleButton

    ''' <summary>
    ''' butPassWord is shared by the password, current-password and temporary-password prompts; the
    ''' SetButton_* routines only change its labels, enabled state and position.
    ''' </summary>
    Private butPassWord As but_ListButton

    ''' <summary>
    ''' The new-password and confirm buttons hold the pair that is compared before ChangePassword
    ''' runs; both start hidden and disabled.
    ''' </summary>
    Private ButPassword_New As but_ListButton
    Private ButPassword_Confirm As but_ListButton

#Region "Electronic Signing controls"

    ''' <summary>
    ''' The fake text box is a plain panel laid over the real comment box while signing is not yet
    ''' allowed; Update_CommentsControls_State swaps which of the two is visible.
    ''' </summary>
    Private es_Comment_TextBox As RichTextBoxEx
    Private es_Comment_FakeTextBox As pnl_SimplePanel
    Private es_Comment_Label As pnl_SimplePanel
    Private es_PredefinedComments_Button As but_SimpleButton ' used just to show the 'pull down' symbol
    Private es_PredefinedComments_List As but_ListButton
    ''' <summary>
    ''' Holds the fixed reason texts and is cleared and refilled each time the reason list opens.
    ''' </summary>
    Private es_PredefinedComments_StringList As List(Of String)

    ' es_List is the list of electronic signing predefined comments/reasons
    Private es_List As New DropDownList

    ' includes/excludes the electronic signing comments from the Log In dialog
    Private es_DisablePredefinedCommentSelection As Boolean = False

#End Region

    Private ButUnLock As but_ListButton

    Private pnlMsg As pnl_SimplePanel

    Private HelpMsg As String = String.Empty

    ''' <summary>
    ''' Owner passed to LoadForm, used as the owner of every on-screen keyboard opened from this
    ''' dialog.
    ''' </summary>
    Private MyOwner As Form
    Private MySender As but_IndentedRound
    Private MYMenuButs As but_SimpleButton()

    ''' <summary>
    ''' LoginType and LoginStatus together decide which action buttons exist and when the action
    ''' button is enabled; LoginStatus is refreshed from the loaded account in UserSelected and
    ''' CheckUserPassword and then overridden by the Show_* routines.
    ''' </summary>
    Private LoginType As EnumLoginType
    Private LoginStatus As EnumUserStatus

    Private gutter As Integer

    Private MyHeader As String

    Private pnlErr As pnl_SimplePanel
    Private pnlHead As pnl_SimplePanel
    Private ButErr As but_SimpleButton

    Private LoginDetails As RCTextDisp

    Private NumberOfVisButs As Integer = 5
    Private NumberofButs As Integer = 0
    Private butHeight As Integer = 50
    Private ButUserheight As Integer = 40
    Private spacer As Integer = 0
    Private ListTopBut As Integer = 0


    Private UserList As List(Of String)
    Private but_list As but_ListButton()

    Private pnlUserFunc As pnl_SimplePanel
    Private pnlMainFunc As pnl_SimplePanel

    ''' <summary>
    ''' butMainFunc is filled by FunctionButtons.CreateMenuStrip_new from index 1; slot 1 holds
    ''' Cancel, Exit, Done or Continue, and slot 2, when drawn, the action button that
    ''' UpdateMainFuncButs and the signing handlers enable.
    ''' </summary>
    Private butUserFunc As but_SimpleButton() = New but_SimpleButton(2) {}
    Public butMainFunc As but_SimpleButton() = New but_SimpleButton(2) {}

    Private ButUserActive As Integer = -1
    Private UserName As String = ""
    ''' <summary>
    ''' Typed values are kept here in plain text between keyboard entries: PassWord holds the
    ''' current or temporary password, and PassWord_new and PassWord_confirm hold the pair compared
    ''' on Log In or Change.
    ''' </summary>
    Private PassWord As String = ""
    Private PassWord_new As String = ""
    Private PassWord_confirm As String = ""

    ''' <summary>
    ''' Read once when the form is created, from the Max_User_Login_Attempts setting;
    ''' CheckUserPassword suspends the account when the failed-attempt count reaches this value.
    ''' </summary>
    Private MaxUserAttempts As Integer = Data.SysData.UofW.Settings.GetSingle("Max_User_Login_Attempts").IntegerValue
    ''' <summary>
    ''' Account record for the chosen username, loaded by UserSelected, LoginUser or LoadForm; most
    ''' checks and DoSysLogin read it, and changes to its status and attempt count reach storage
    ''' only through the repository's SaveChanges.
    ''' </summary>
    Private mLoginUser As DbUser
    ''' <summary>
    ''' Set to the session user when unlocking; butPassword_Click compares it with the chosen user
    ''' to decide whether saving a first password also logs that user in.
    ''' </summary>
    Private PrevUserName As String = ""
    Private DisplaySpeed As Integer = 150
    Private mColorOrange As Color = Color.Orange()

    ''' <summary>
    ''' Login panel geometry; LoadForm computes these before any panel is built, and LoadBasePanel
    ''' and LoadLoginButs place pnlBase and pnlLogIn with them.
    ''' </summary>
    Private LoginTop As Integer = 0
    Private LoginLeft As Integer = 0
    Private LoginWidth As Integer = 300
    Private LoginHeight As Integer = 100

#End Region

    Private mTempInfo As String

#Region "Form Subroutines and Functions"

    ''' <summary>
    ''' Closes and disposes the dialog only when it is visible; a hidden instance is left as it is.
    ''' </summary>
    Public Sub CheckIfDisplayed()
        If Not IsNothing(Me) Then
            If Me.Visible Then
                Me.Visible = False
                Me.Close()
                Me.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Entry point: callers create the form, call this, then show it. It sizes the form to the
    ''' whole page and uses its back color as the transparency key, so only the drawn panels appear.
    ''' It then dispatches on the login type. disablePredefinedCommentSelection is stored first
    ''' because the signing setup reads it to decide whether the hard-coded reason replaces the
    ''' reason list.
    ''' </summary>
    Public Sub LoadForm(owner As Object, _LoginType As EnumLoginType, _
                        Optional signDescription As String = "",
                        Optional disablePredefinedCommentSelection As Boolean = False, _
                        Optional ByVal hard_Coded_predefined_Reason As String = "")
        Me.LoginType = _LoginType
        Me.es_DisablePredefinedCommentSelection = disablePredefinedCommentSelection

        Me.BackColor = Skin.FormTransparencyKey
        Me.TransparencyKey = Me.BackColor
        Me.MyOwner = owner

        Width = SystemSettings.frmPageWidth
        Height = SystemSettings.frmPageHeight
        Left = 0
        Top = 0

        StartPosition = FormStartPosition.CenterParent
        LoginWidth = sn(460)
        LoginHeight = sn(480)
        ' Centers the panel on the page; for example a 1080-pixel page and a LoginHeight of 480
        ' give LoginTop = 540 - 240 = 300, and assigning to the Integer field rounds any
        ' fractional result.
        LoginTop = SystemSettings.frmPageHeight / 2 - (LoginHeight / 2)
        LoginLeft = SystemSettings.frmPageWidth / 2 - (LoginWidth / 2)

        ' Each branch builds its own controls; the final Else covers Login, ChangePassword and
        ' ShowLoginDetails and shows the option menu, from which Show_Login, Show_ChangeCurr and
        ' Show_Details are reached. That branch also loads the session user's account so the
        ' header can show its name and Show_ChangeCurr can greet it.
        If LoginType = EnumLoginType.UnLockInterface Then
            ShowLoginToUnlockInterface()
        ElseIf LoginType = EnumLoginType.StartupLogin Then
            ShowStartupLogin()
        ElseIf LoginType = EnumLoginType.ElectronicSignature Then
            Show_ElectronicSignatureLogin(signDescription, hard_Coded_predefined_Reason)
        ElseIf LoginType = EnumLoginType.DefaultUserLogin Then
            ShowDefaultUserLogin()
        Else
            DisplayOptionsList()
            If Not String.IsNullOrEmpty(daltaRa.Common.ActiveSession.User.Username) Then
                mLoginUser = GetUserAccount(daltaRa.Common.ActiveSession.User.Username)
                Me.pnlUser.Text = mLoginUser.Username
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the option-menu frame: pnlBase at the computed login position, the user header strip
    ''' across its top, a square image holding one glyph from the Segoe MDL2 Assets font, and
    ''' pnlOptionButtons just below the header. pnlOptionButtons gets the full base height here;
    ''' DisplayOptionsList shrinks both panels once the buttons are laid out.
    ''' </summary>
    Private Sub LoadBasePanel()

        Me.pnlBase = New pnl_SimplePanel
        With Me.pnlBase

            .Parent = Me
            Set_Dialog_New(Me.pnlBase)

            .Left = Me.LoginLeft
            .Top = LoginTop
            .Width = LoginWidth
            .Height = LoginHeight

        End With

        Me.pnlUser = New pnl_SimplePanel
        With Me.pnlUser

            .Parent = Me.pnlBase
            Set_SimplePanel_New(pnlUser)
            .Top = sn(10)
            .Left = sn(10)
            .Width = Me.pnlBase.Width - (.Left * 2)
            .Height = sn(150) - .Top
            ' The wide left text margin keeps the user name clear of the image panel placed inside
            ' this strip.
            .TextMargin = New System.Windows.Forms.Padding(sn(130), sn(30), sn(10), sn(20))
            .TextAlign = System.Drawing.ContentAlignment.BottomLeft
            .ForeColor = Color.White

            .Corners.UpperLeft = Skin.Background.Frame_Corners.UpperLeft
            .Corners.UpperRight = Skin.Background.Frame_Corners.UpperRight
            .Corners.LowerLeft = sn(12)
            .Corners.LowerRight = sn(12)

            .BorderShow = True
            .BorderWidth = sn(1)
            .BorderFillBlend = New DaltaraControlClass({Skin.LightGray, Skin.LightGray}, {0, 1})
            .AuxSpacePercent = 0

        End With

        Me.pnlUserImage = New pnl_SimplePanel
        With Me.pnlUserImage

            .Parent = Me.pnlUser
            Set_Dialog_New(pnlUserImage)
            .Top = sn(30)
            .Left = sn(20)
            .Height = sn(100)
            .Width = sn(100)
            .Corners.All = sn(12)
            .Text = ChrW(&HE13D)
            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            .Font = eFont.Font("Segoe MDL2 Assets", sn(50), Drawing.FontStyle.Regular)
            .BackgroundImageLayout = ImageLayout.Zoom

        End With

        Me.pnlOptionButtons = New pnl_SimplePanel
        With Me.pnlOptionButtons
            .Parent = Me.pnlBase
            Set_SimplePanel_New(pnlOptionButtons)
            .Top = Me.pnlUser.Top + Me.pnlUser.Height
            .Left = 0
            .Width = Me.pnlBase.Width
            .Height = Me.pnlBase.Height
        End With

    End Sub

    ''' <summary>
    ''' Builds the five-item option menu and sets which items are enabled. LoadLoginButs runs as
    ''' well because Show_Login and Show_ChangeCurr reuse pnlLogIn and its buttons after the menu is
    ''' shown. Each button's Tag is the command string that ButOption_Click dispatches on.
    ''' </summary>
    Private Sub DisplayOptionsList()

        LoadLoginButs()
        LoadBasePanel()

        Dim OptionList As String() = New String(4) {"Log In", "Change Password", "Lock Interface", "Show Login Details", "Close"}
        Dim OptionAuth As String() = New String(4) {"Login", "Change", "Lock", "Details", "Close"}

        ' String comparison against the empty string, so any non-empty session user name turns the
        ' first item into Log Out with the Logout tag.
        If daltaRa.Common.ActiveSession.User.Username > "" Then
            OptionList(0) = "Log Out"
            OptionAuth(0) = "Logout"
        End If

        ' Buttons are stacked top to bottom with a fixed gap below the previous one; ReDim
        ' Preserve grows but_list by one slot per pass, so after the loop it holds five buttons.
        For I As Integer = 0 To OptionList.Count - 1
            ReDim Preserve but_list(I)
            but_list(I) = New but_ListButton
            With but_list(I)
                .Parent = Me.pnlOptionButtons
                .Height = sn(40)
                Set_SimpleListButton_New(but_list(I), but_ListButton.eStyle.Button)
                If I = 0 Then
                    .Top = sn(20)
                Else
                    .Top = but_list(I - 1).Top + but_list(I - 1).Height + sn(8)
                End If
                .Text = OptionList(I)
                .Left = sn(30)
                .Width = Me.LoginWidth - (.Left * 2)
                .Tag = OptionAuth(I)
                AddHandler .ButCLick, AddressOf ButOption_Click
            End With
        Next

        ' Shrinks the button panel and then the base panel to fit the last button plus a margin,
        ' so the dialog height follows the number of options.
        Me.pnlOptionButtons.Height = Me.but_list(OptionList.Count - 1).Top + Me.but_list(OptionList.Count - 1).Height + sn(20)
        Me.pnlBase.Height = Me.pnlOptionButtons.Top + Me.pnlOptionButtons.Height + sn(1)

        ' With a restricted user menu, Log In and Change are off, Lock is available only to a
        ' logged-in user who is not DefaultUser, and Details and Close stay on.
        If daltaRa.Common.AppGlobals.userMenuRestricted Then
            Me.but_list(Options.Login).Enabled = False
            Me.but_list(Options.Lock).Enabled = daltaRa.Common.ActiveSession.User.IsLoggedIn And daltaRa.Common.ActiveSession.User.Username <> "DefaultUser"
            Me.but_list(Options.Change).Enabled = False
            Me.but_list(Options.Details).Enabled = True
            Me.but_list(Options._exit).Enabled = True
        Else

            ' In the DefaultUser session Log In is enabled only when UserModel lists at least one
            ' user, and Lock and Change stay off. Any other session gets Lock and Change only
            ' while logged in as a real user, and Details while logged in at all.
            If daltaRa.Common.ActiveSession.User.Username = "DefaultUser" Then
                ''' Login
                If UserModel.GetUserList().Count > 0 Then
                    Me.but_list(Options.Login).Enabled = True
                Else
                    Me.but_list(Options.Login).Enabled = False
                End If
                ''' Lock
                Me.but_list(Options.Lock).Enabled = False
                ''' Change
                Me.but_list(Options.Change).Enabled = False
                ''' Details
                Me.but_list(Options.Details).Enabled = True
                ''' Close
                Me.but_list(Options._exit).Enabled = True

            Else
                ''' Login
                Me.but_list(Options.Login).Enabled = True
                ''' Lock
                Me.but_list(Options.Lock).Enabled = daltaRa.Common.ActiveSession.User.IsLoggedIn And daltaRa.Common.ActiveSession.User.Username <> "DefaultUser"
                ''' Change
                Me.but_list(Options.Change).Enabled = daltaRa.Common.ActiveSession.User.IsLoggedIn And daltaRa.Common.ActiveSession.User.Username <> "DefaultUser"
                ''' Details
                Me.but_list(Options.Details).Enabled = daltaRa.Common.ActiveSession.User.IsLoggedIn
                ''' Close
                Me.but_list(Options._exit).Enabled = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Handles the option menu. The sender is cast to Object so hlState and Tag are reached by late
    ''' binding, which needs Option Strict Off. The highlight stays on while the command runs and is
    ''' turned off afterwards. Lock creates the shared GUILock on first use, locks the system and
    ''' closes this dialog.
    ''' </summary>
    Public Sub ButOption_Click(sender As Object, e As EventArgs)
        DirectCast(sender, Object).hlState = True
        Dim tag As String = CStr(DirectCast(sender, Object).tag)

        Select Case tag
            Case "Login"
                Show_Login()
            Case "Logout"
                Me.DoLogOut()
            Case "Lock"
                If IsNothing(GlobalForms.guiLock) Then
                    GlobalForms.guiLock = New GUILock
                End If
                GlobalForms.guiLock.LockSystem(False, False)
                ' The lock screen takes the clicks from here on (the caller goes on with the
                ' session locked).
                Me.Hide()
                Me.Close()
            Case "Change"
                Show_ChangeCurr()
            Case "Details"
                Show_Details()
            Case "Close"
                Me.Hide()
                Me.Close()
        End Select

        DirectCast(sender, Object).hlstate = False
    End Sub

    ''' <summary>
    ''' The quoted user name is captured before DoSysLogout clears the session, so the audit entry
    ''' written at the end still names who logged out. After logout the session is switched to the
    ''' default-user status. When default users are active the dialog closes; otherwise it can turn
    ''' into the startup login in place. The current submenu is redrawn last so its buttons match
    ''' the logged-out state.
    ''' </summary>
    Public Sub DoLogOut(Optional showLoginMsg As Boolean = True)
        Dim logoutMsg = "'" & daltaRa.Common.ActiveSession.User.Username & "'"
        UserName = ""
        DoSysLogout()
        '-- Single User Mode
        UserModel.SetDefaultUserStatus()
        If DefaultUsersConstants.DefaultUserActive Then
            Me.Close()
            Me.Dispose()
        Else
            If showLoginMsg Then
                Me.LoginType = EnumLoginType.StartupLogin
                Me.ShowStartupLogin()
            End If
        End If
        AuditTrailsModel.ReportAction("Logout", "Lock Screen", EnumAuditEventLabel.Logout.ToString, logoutMsg)
        Main.DisplaySubmenu(Main.ActiveMenu)
    End Sub

#Region "Electronic Signing"

    ''' <summary>
    ''' Adds the reason list, the additional-comment box, its caption and the overlay panel to
    ''' pnlLogIn. It must run after LoadLoginButs, because the list is positioned from butPassWord;
    ''' Show_ElectronicSignatureLogin moves everything again once the header height is known. Each
    ''' control is created only if it does not exist yet.
    ''' </summary>
    Private Sub LoadElectronicSigningControls(Optional ByVal hard_Coded_predefined_Reason As String = "")

        Dim left_gutter As Integer = sn(20)
        Dim ctrls_width As Integer = Me.LoginWidth - (2 * left_gutter)
        ' Predefined Reasons button (cannot be clicked but just looks like the 'dropdown' symbol)

        If IsNothing(es_PredefinedComments_List) Then es_PredefinedComments_List = New but_ListButton

        With es_PredefinedComments_List
            .Parent = Me.pnlLogIn
            .Height = sn(butHeight)
            Set_LoginButton_New(es_PredefinedComments_List)
            .Top = Me.butPassWord.Location.Y + Me.butPassWord.Height + sn(64)
            .Left = left_gutter
            .Width = ctrls_width
            .Text = "Predefined Comment"
            ' A non-empty hard-coded reason is shown at once in the list's AuxText; the list
            ' starts disabled and is enabled only after a valid password.
            .AuxText = hard_Coded_predefined_Reason
            .HLColorClickSolid = Skin.PullDownGray
            .CanLock = False
            .ForeColor = Color.Orange
            .Visible = True
            .Enabled = False
            AddHandler .ButCLick, AddressOf ShowElectronicSigningPredefinedReasons_Click
        End With

        If IsNothing(es_PredefinedComments_Button) Then es_PredefinedComments_Button = New but_SimpleButton

        With es_PredefinedComments_Button

            .Parent = Me.es_PredefinedComments_List
            Set_SimpleButton_New(es_PredefinedComments_Button)
            .Style = but_SimpleButton.eStyle.Button
            .HLStyle = but_SimpleButton.eHLStyle.None
            .Top = Me.es_PredefinedComments_List.BorderWidth
            .ColorFillSolid = Color.Transparent
            .Height = Me.es_PredefinedComments_List.Height - (.Top * 2)
            .Corners.UpperRight = Me.es_PredefinedComments_List.Corners.UpperRight
            .Corners.LowerRight = Me.es_PredefinedComments_List.Corners.LowerRight
            .Width = sn(45)
            .Left = Me.es_PredefinedComments_List.Width - .Width + sn(1)
            .CanLock = False

            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            .TextMargin = New System.Windows.Forms.Padding(0, sn(5), 0, 0)
            ' With a hard-coded reason the arrow glyph is left blank, so the list does not look
            ' selectable.
            .Text = IIf(hard_Coded_predefined_Reason.Length > 0, "", "▼")
            .Visible = False
            .Enabled = False
            AddHandler .ButCLick, AddressOf ShowElectronicSigningPredefinedReasons_Click

        End With

        If IsNothing(es_Comment_TextBox) Then es_Comment_TextBox = New RichTextBoxEx

        With Me.es_Comment_TextBox
            .Parent = Me.pnlLogIn
            .Top = Me.es_PredefinedComments_List.Location.Y + Me.es_PredefinedComments_List.Height + sn(38)
            .Left = left_gutter
            .Width = ctrls_width
            .Height = sn(74)
            .Multiline = True
            ' Text normally arrives from the keyboard in es_Comment_TextBox_Click rather than by
            ' typing, and every change runs es_Comment_TextBox_TextChanged, which re-evaluates the
            ' Sign button.
            .MaxLength = MAX_CHARS_ADDITIONAL_COMMENTS
            .BorderStyle = BorderStyle.None
            .Font = eFont.Font("Calibri", sn(11))
            .Text = ""
            .Visible = True
            .Enabled = True
            .BackColor = Skin.List.Button
            .ForeColor = Drawing.Color.Orange
            .ReadOnly = False
            AddHandler .TextChanged, AddressOf es_Comment_TextBox_TextChanged
            AddHandler .Click, AddressOf es_Comment_TextBox_Click
        End With
        Me.es_Comment_TextBox.BringToFront()
        Me.es_Comment_TextBox.Refresh()

        If IsNothing(es_Comment_Label) Then es_Comment_Label = New pnl_SimplePanel

        With es_Comment_Label
            .Parent = Me.pnlLogIn
            Set_SimplePanel_New(es_Comment_Label)
            .Left = left_gutter
            .Top = Me.es_Comment_TextBox.Location.Y - sn(20)
            .ForeColor = Color.White
            .Text = String.Format("Additional Comments (max {0} characters)", MAX_CHARS_ADDITIONAL_COMMENTS + 1)
            .TextAlign = System.Drawing.ContentAlignment.MiddleLeft
            .Font = eFont.Font("Arial", sn(10))
            .Width = ctrls_width
            .Height = GetTextHeight(.Text, es_Comment_Label, .Font) * 1.1
            .Visible = True
            .BackColor = Color.Transparent
            .BringToFront()
            .Refresh()
        End With

        ' The overlay matches the comment box's position and size and is brought to the front
        ' after it, so it covers the box until Update_CommentsControls_State(True) hides it.
        If IsNothing(es_Comment_FakeTextBox) Then es_Comment_FakeTextBox = New pnl_SimplePanel

        With es_Comment_FakeTextBox
            .Parent = Me.pnlLogIn
            Set_SimplePanel_New(es_Comment_FakeTextBox)
            .Left = left_gutter
            .Top = Me.es_Comment_TextBox.Location.Y
            .ForeColor = Color.White
            .Text = ""
            .Width = ctrls_width
            .Height = Me.es_Comment_TextBox.Height
            .Visible = True
            .Enabled = True
            .BackColor = Skin.List.Button
            .ForeColor = Color.Orange
            .BringToFront()
            .Refresh()
        End With

    End Sub

#End Region

    ''' <summary>
    ''' Builds pnlLogIn, hidden, with every control any login mode may need: header, username entry
    ''' with its arrow, message panel, the three password buttons at one spot, the bottom strip for
    ''' action buttons and the error overlay. The Show and SetButton routines later decide which of
    ''' these are visible and where they sit.
    ''' </summary>
    Private Sub LoadLoginButs()

        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Dim gutter As Integer = 0
        Dim spacer As Integer = 0
        Dim left_gutter As Integer = sn(20)
        Dim ctrls_width As Integer = Me.LoginWidth - (2 * left_gutter)

        Me.pnlLogIn = New pnl_SimplePanel
        With Me.pnlLogIn
            .Parent = Me
            .Visible = False
            Set_Dialog_New(pnlLogIn)
            .Left = Me.LoginLeft
            .Top = Me.LoginTop
            .Width = Me.LoginWidth
            .Height = Me.LoginHeight
            .TextMargin = New System.Windows.Forms.Padding(0, 5, 0, 0)
            .Font = eFont.Font("Arial", sn(12))
        End With

        Me.pnlHeader = New pnl_SimplePanel
        With Me.pnlHeader
            .Parent = Me.pnlLogIn
            Set_SimplePanel_New(pnlHeader)
            .Left = left_gutter
            .Top = left_gutter
            .Width = ctrls_width
            .Height = sn(30)
            .TextAlign = System.Drawing.ContentAlignment.TopCenter
            .Font = eFont.Font("Arial", sn(10), FontStyle.Bold)
        End With

        ' Show username
        Me.butUserEntry = New but_ListButton
        With Me.butUserEntry
            .Parent = Me.pnlLogIn
            .Height = sn(butHeight)
            Set_LoginButton_New(butUserEntry)
            .Top = sn(30)
            .Left = left_gutter
            .Width = ctrls_width
            .HLColorClickSolid = Skin.PullDownGray
            .CanLock = False
            .ForeColor = Color.Orange()
            .AuthTask = Common.EnumPermission.None
            AddHandler .ButMouseUp, AddressOf butUser_Click
        End With

        Me.butListDown = New but_SimpleButton
        With Me.butListDown
            .Parent = Me.butUserEntry
            Set_SimpleButton_New(butListDown)
            .Style = but_SimpleButton.eStyle.Button
            .HLStyle = but_SimpleButton.eHLStyle.None
            .Top = Me.butUserEntry.BorderWidth
            .ColorFillSolid = Color.Transparent
            .Height = Me.butUserEntry.Height - (.Top * 2)
            .Corners.UpperRight = Me.butUserEntry.Corners.UpperRight
            .Corners.LowerRight = Me.butUserEntry.Corners.LowerRight
            .Width = sn(45)
            .Left = Me.butUserEntry.Width - .Width + sn(1)
            .CanLock = False
            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            .TextMargin = New System.Windows.Forms.Padding(0, sn(5), 0, 0)
            .Text = "▼"
            .AuthTask = Common.EnumPermission.None
            AddHandler .ButCLick, AddressOf ShowUserList
        End With

        ' Login or other informational messages
        Me.pnlMsg = New pnl_SimplePanel
        With Me.pnlMsg
            .Parent = Me.pnlLogIn
            Button_Settings.Set_Transparent(Me.pnlMsg)
            .Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
            .Left = left_gutter
            .Width = ctrls_width
            .Height = sn(80)
            .TextAlign = System.Drawing.ContentAlignment.TopLeft
            .AuxSpacePercent = 0
            .TextMargin = New System.Windows.Forms.Padding(0)
            .Font = eFont.Font("Arial", sn(10))
            .Visible = False
        End With

        ' Enter password
        Me.butPassWord = New but_ListButton
        With Me.butPassWord
            .Parent = Me.pnlLogIn
            .Height = sn(butHeight)
            Set_LoginButton_New(butPassWord)
            .Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
            .Left = left_gutter
            .Width = ctrls_width
            .Enabled = False
            .CanLock = False
            .AuthTask = Common.EnumPermission.None
            .Visible = False
            AddHandler .ButMouseUp, AddressOf butPassword_Click
        End With

        ' Enter password new
        Me.ButPassword_New = New but_ListButton
        ' All three password buttons start hidden and disabled at the same Top;
        ' SetButton_Password, SetButton_NewPassword and SetButton_ConfirmPassword later move them
        ' below the message panel or the previous field.
        With Me.ButPassword_New
            .Parent = Me.pnlLogIn
            .Height = sn(butHeight)
            Set_LoginButton_New(ButPassword_New)
            .Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
            .Left = left_gutter
            .Width = ctrls_width
            .Enabled = False
            .CanLock = False
            .Visible = False
            .AuthTask = Common.EnumPermission.None
            AddHandler .ButMouseUp, AddressOf butPasswordNew_Click
        End With

        ' Enter new password confirm 
        Me.ButPassword_Confirm = New but_ListButton
        With Me.ButPassword_Confirm
            .Parent = Me.pnlLogIn
            .Height = sn(butHeight)
            Set_LoginButton_New(ButPassword_Confirm)
            .Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
            .Left = left_gutter
            .Width = ctrls_width
            .Enabled = False
            .CanLock = False
            .Visible = False
            .AuthTask = Common.EnumPermission.None
            AddHandler .ButMouseUp, AddressOf butPasswordConfirm_Click
        End With

        ' Bottom strip for the action buttons, anchored to the bottom of pnlLogIn;
        ' DrawMainFuncButs fills it and ShowErrorMessage hides it while the error overlay is up.
        Me.pnlMainFunc = New pnl_SimplePanel
        With Me.pnlMainFunc
            .Parent = Me.pnlLogIn
            Set_SimplePanel_New(pnlMainFunc)
            .Left = sn(10)
            .Height = 0.9 * sbheight
            .Width = Me.pnlLogIn.Width - (.Left * 2)
            .Top = Me.pnlLogIn.Height - .Height - sn(10)
            .ColorFillSolid = Color.Transparent
            .BringToFront()
            .Visible = True
        End With
        ' display error notices
        Me.pnlErr = New pnl_SimplePanel
        ' Error overlay covering nearly all of the login panel; ShowErrorMessage fills its text
        ' and header, and ButExit_Click, wired to the OK button below, hides it again.
        With Me.pnlErr
            .Parent = Me.pnlLogIn
            Set_Dialog_New(pnlErr)
            .ColorFillSolid = Me.pnlLogIn.ColorFillSolid
            .Top = sn(30)
            .Left = sn(20)
            .Width = Me.pnlLogIn.Width - (.Left * 2)
            .Height = Me.pnlLogIn.Height - (.Top * 2)
            .TextAlign = System.Drawing.ContentAlignment.TopCenter
            .AuxSpacePercent = 0
            .TextMargin = New System.Windows.Forms.Padding(sn(5), sn(50), sn(20), sn(5))
            .Font = eFont.Font("Arial", sn(12), FontStyle.Bold)
            .ForeColor = Color.White
            .Visible = False
        End With

        Me.pnlHead = New pnl_SimplePanel
        With Me.pnlHead
            .Parent = Me.pnlErr
            Set_SimplePanel_New(pnlHead)
            .ColorFillSolid = Color.Red
            .Top = sn(5)
            .Left = sn(5)
            .Corners.UpperLeft = Me.pnlErr.Corners.UpperLeft
            .Corners.UpperRight = Me.pnlErr.Corners.UpperRight
            .Corners.LowerLeft = 0
            .Corners.LowerRight = 0
            .Width = Me.pnlErr.Width - (.Left * 2)
            .Height = sn(30)
            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            .Text = "ERROR"
            .AuxSpacePercent = 0
            .TextMargin = New System.Windows.Forms.Padding(10, 10, 10, 10)
            .Font = eFont.Font("Arial", sn(12), FontStyle.Bold)
            .ForeColor = Color.White
            .Visible = True
        End With

        ' Error message exit to login screen
        Me.ButErr = New but_SimpleButton
        With Me.ButErr
            .Parent = Me.pnlErr
            Set_FunctionButton_New(ButErr)
            .Width = sn(120)
            .Left = Me.pnlErr.Width / 2 - (.Width / 2)
            .Height = 0.9 * sbheight
            .Top = Me.pnlErr.Height - .Height - sn(15)
            .CanLock = False
            .Visible = True
            .Text = "OK"
            .AuthTask = Common.EnumPermission.None
            .Enabled = True
            AddHandler .ButMouseUp, AddressOf ButExit_Click
        End With

    End Sub

    ''' <summary>
    ''' Shows the login panel fixed to DefaultUser: the entry is locked, the arrow and password are
    ''' hidden, and UserSelected loads that account and sets UserName so UpdateMainFuncButs can
    ''' enable Log In. LoginType stays DefaultUserLogin from LoadForm, which gives the Exit Software
    ''' and Log In pair in DrawMainFuncButs.
    ''' </summary>
    Private Sub ShowDefaultUserLogin(Optional mainlogin As Boolean = False)
        Dim headerText As String = "Log in as Default User" & vbCrLf &
                "to use " & AppGlobals.CompanyInfo.ApplicationName.Trim() & " Software"
        ShowDefaultLoginTemplate(headerText)
        Me.butUserEntry.AuxText = "DefaultUser"
        Me.butUserEntry.Locked = True
        Me.butListDown.Visible = False
        Me.butPassWord.Visible = False
        Me.UserSelected("DefaultUser")
    End Sub

    ''' <summary>
    ''' Switches from the option menu to the login panel. Without DontReset the username is prompted
    ''' and the password disabled; with it the chosen user is kept and the password prompt is
    ''' highlighted. A Top of 0 means a button was never placed, so a default position is set.
    ''' </summary>
    Private Sub Show_Login(Optional mainlogin As Boolean = False, Optional DontReset As Boolean = False)

        Me.pnlBase.Visible = False
        Me.pnlLogIn.Visible = True
        Me.butListDown.Enabled = True
        Me.butUserEntry.Enabled = True
        Me.butUserEntry.Parent = pnlLogIn
        Me.butUserEntry.Visible = True
        If Me.butUserEntry.Top = 0 Then
            Me.butUserEntry.Top = sn(50)
        End If
        Me.butPassWord.Parent = pnlLogIn
        Me.butPassWord.Visible = True
        If Me.butPassWord.Top = 0 Then
            Me.butPassWord.Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
        End If
        If Not DontReset Then
            SetButton_User(True, True)
            SetButton_Password(False, False)
        Else
            SetButton_User(True, False)
            SetButton_Password(True, True)
        End If
        Me.butUserEntry.Locked = False
        Me.butListDown.Visible = True
        Me.ButPassword_New.Visible = False
        Me.ButPassword_Confirm.Visible = False
        DrawMainFuncButs()
        UpdateMainFuncButs()

    End Sub

    ''' <summary>
    ''' LoginType is switched to Login only after the template has drawn its buttons. That first
    ''' drawing uses the previous type, so StartupLogin from LoadForm gives a single Cancel or Exit
    ''' Software button, while later redraws use the Login table keyed by account status.
    ''' </summary>
    Private Sub ShowStartupLogin(Optional DontReset As Boolean = False)
        Dim headerText As String = "Log in with your daltaRa User Account to use" & vbCrLf &
                AppGlobals.CompanyInfo.ApplicationName.Trim() & " Software"
        ShowDefaultLoginTemplate(headerText)
        Me.LoginType = EnumLoginType.Login
    End Sub

    ''' <summary>
    ''' Shared layout for the startup, unlock and default-user modes. It builds the panels on first
    ''' use, sizes the header to its wrapped text and stacks username and password below it. It then
    ''' resets both prompts, clears any message and redraws the action buttons for the current
    ''' LoginType.
    ''' </summary>
    Private Sub ShowDefaultLoginTemplate(ByVal headerText As String)

        If IsNothing(Me.pnlBase) Then
            LoadBasePanel()
            LoadLoginButs()
        End If

        Me.pnlBase.Visible = False
        Me.pnlLogIn.Visible = True
        Me.butListDown.Enabled = True
        Me.butUserEntry.Enabled = True
        Me.pnlHeader.Top = sn(30)
        Me.pnlHeader.ForeColor = Color.White
        Me.pnlHeader.Text = headerText
        ' The header height is the measured text height plus ten percent, and the username entry
        ' is then placed below it, so a longer application name pushes the fields down.
        Me.pnlHeader.Height = GetTextHeight(Me.pnlHeader.Text, Me.pnlHeader, Me.pnlHeader.Font) * 1.1
        Me.pnlHeader.Visible = True
        Me.butUserEntry.Parent = pnlLogIn
        Me.butUserEntry.Visible = True
        Me.butUserEntry.Top = Me.pnlHeader.Top + Me.pnlHeader.Height + sn(10)
        Me.butPassWord.Parent = pnlLogIn
        Me.butPassWord.Visible = True
        Me.butPassWord.Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
        SetButton_User(True, True)
        SetButton_Password(False, False)
        Me.ButPassword_New.Visible = False
        Me.ButPassword_Confirm.Visible = False
        ClearMsg()
        DrawMainFuncButs()
        UpdateMainFuncButs()
    End Sub

    ''' <summary>
    ''' Builds the signing variant of the login panel. The description is shown in the header and
    ''' kept in pnlHeader.Tag, which the Sign handler uses in its confirmation text and audit
    ''' record. The reason and comment controls are moved below the password button after the header
    ''' is measured, and they stay disabled until a valid password.
    ''' </summary>
    Private Sub Show_ElectronicSignatureLogin(signDescription As String,
                                              Optional ByVal hard_Coded_predefined_Reason As String = "")

        If IsNothing(Me.pnlBase) Then

            LoadBasePanel()

            LoadLoginButs()

            If Me.es_DisablePredefinedCommentSelection Then
                LoadElectronicSigningControls(hard_Coded_predefined_Reason)
            Else
                LoadElectronicSigningControls()
            End If
        End If

        ' Without a parent form the dialog is placed manually near the top-left and the panel is
        ' centered on the page; for example a 1920 page and a 460 panel give Left = 960 - 230 =
        ' 730.
        If IsNothing(Me.Parent) Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Top = sn(4)
            Me.Left = sn(4)
            Me.pnlLogIn.Left = CInt(SystemSettings.frmPageWidth * 0.5F - pnlLogIn.Width * 0.5F)
        End If

        ' With reason selection disabled, the hard-coded reason kept in the list's AuxText becomes
        ' es_List.Selection, which the Sign handler puts in the confirmation and returns as the
        ' reason.
        If Me.es_DisablePredefinedCommentSelection Then Me.es_List.Selection = Me.es_PredefinedComments_List.AuxText

        Me.pnlBase.Visible = False
        Me.pnlLogIn.Visible = True
        Me.butListDown.Enabled = True
        Me.butUserEntry.Enabled = True
        Me.pnlHeader.Font = eFont.Font("Arial", sn(12), FontStyle.Bold)
        Me.pnlHeader.Top = sn(30)
        Me.pnlHeader.ForeColor = Color.White
        Me.pnlHeader.Text = "ELECTRONIC SIGNING" & vbCrLf &
                "Log in with your daltaRa Account to Sign" & vbCrLf & signDescription

        Me.pnlHeader.Tag = signDescription
        Me.pnlHeader.Height = GetTextHeight(Me.pnlHeader.Text, Me.pnlHeader, Me.pnlHeader.Font) * 1.1
        Me.pnlHeader.Visible = True
        Me.butUserEntry.Parent = pnlLogIn
        Me.butUserEntry.Visible = True
        Me.butUserEntry.Top = Me.pnlHeader.Top + Me.pnlHeader.Height + sn(10)
        Me.butPassWord.Parent = pnlLogIn
        Me.butPassWord.Visible = True
        Me.butPassWord.Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)

        Me.es_PredefinedComments_List.Top = Me.butPassWord.Location.Y + Me.butPassWord.Height + sn(10)
        Me.es_PredefinedComments_Button.Top = Me.es_PredefinedComments_List.BorderWidth

        Me.es_Comment_TextBox.Top = Me.es_PredefinedComments_List.Location.Y + Me.es_PredefinedComments_List.Height + sn(38)
        Me.es_Comment_Label.Top = Me.es_Comment_TextBox.Location.Y - sn(20)
        Me.es_Comment_FakeTextBox.Top = Me.es_Comment_TextBox.Location.Y

        SetButton_User(True, True)
        SetButton_Password(False, False)
        Me.ButPassword_New.Visible = False
        Me.ButPassword_Confirm.Visible = False
        ClearMsg()
        DrawMainFuncButs()
        UpdateMainFuncButs()

        Me.LoginType = EnumLoginType.ElectronicSignature

    End Sub

    ''' <summary>
    ''' Preselects the session user, so unlocking normally needs only the password, and keeps that
    ''' name in PrevUserName for butPassword_Click. LoginType is already UnLockInterface from
    ''' LoadForm, so the template draws Cancel and Unlock and UserSelected does not switch to the
    ''' startup layout.
    ''' </summary>
    Private Sub ShowLoginToUnlockInterface()
        ShowDefaultLoginTemplate("Log in to unlock the interface")
        If Not String.IsNullOrEmpty(Common.ActiveSession.User.Username) Then
            mLoginUser = GetUserAccount(Common.ActiveSession.User.Username)
            Me.UserSelected(mLoginUser.Username)
        End If
        SetButton_User(True)
        Me.butUserEntry.AuxText = Common.ActiveSession.User.Username
        SetButton_Password(True, True)
        PrevUserName = Common.ActiveSession.User.Username
        Me.LoginType = EnumLoginType.UnLockInterface
    End Sub

    ''' <summary>
    ''' Marks the dialog as Expired, shows the message and hides every password field;
    ''' DrawMainFuncButs then offers only Continue, which ButMainFunc_Click handles by going back to
    ''' a fresh login.
    ''' </summary>
    Private Sub Show_Expired(msg As String)
        Me.LoginStatus = Common.EnumUserStatus.Expired
        ShowMsg(msg)
        UserName = ""
        Me.butPassWord.Visible = False
        ButPassword_New.Visible = False
        ButPassword_Confirm.Visible = False
        DrawMainFuncButs()
        UpdateMainFuncButs()

    End Sub

    ''' <summary>
    ''' Uses the ActiveTemporary status so that DrawMainFuncButs shows only a Cancel button, after
    ''' the user name is cleared and all password fields are hidden.
    ''' </summary>
    Private Sub Show_Suspended(msg As String)

        Me.LoginStatus = Common.EnumUserStatus.ActiveTemporary
        ShowMsg(msg)
        UserName = ""
        Me.butPassWord.Visible = False
        ButPassword_New.Visible = False
        ButPassword_Confirm.Visible = False
        DrawMainFuncButs()
        UpdateMainFuncButs()
    End Sub


    ''' <summary>
    ''' Change-password layout for the logged-in user. The username entry is hidden at the top, and
    ''' the current, new and confirm fields are stacked below the greeting. It reads mLoginUser,
    ''' which LoadForm loads from the session user before the menu offers this option. Change is
    ''' enabled by UpdateMainFuncButs only when all three passwords are filled.
    ''' </summary>
    Private Sub Show_ChangeCurr()

        Me.LoginType = EnumLoginType.ChangePassword
        Me.LoginStatus = Common.EnumUserStatus.ResetPasswordForce
        pnlBase.Visible = False
        pnlLogIn.Visible = True
        butUserEntry.Parent = pnlLogIn
        butUserEntry.Visible = False
        butUserEntry.Top = sn(0)
        UserName = Common.ActiveSession.User.Username
        ShowMsg("Hi " & mLoginUser.Username & vbCrLf &
                    "To change your password enter your current password, then enter and confirm your new password")

        butPassWord.Parent = pnlLogIn
        butPassWord.Visible = True
        butPassWord.Top = butUserEntry.Height + sn(10)
        SetButton_CurrPassword(True, True)

        ButPassword_New.Parent = pnlLogIn
        ButPassword_New.Visible = True
        ButPassword_New.Top = butPassWord.Top + butPassWord.Height + sn(10)
        SetButton_NewPassword(False, True)

        ButPassword_Confirm.Parent = pnlLogIn
        ButPassword_Confirm.Visible = True
        ButPassword_Confirm.Top = ButPassword_New.Top + ButPassword_New.Height + sn(10)
        SetButton_ConfirmPassword(False, True)

        DrawMainFuncButs()
        UpdateMainFuncButs()
    End Sub

    ''' <summary>
    ''' Hides the option buttons, draws the details panel and fills it once. The one-second timer
    ''' then calls ShowAccountDetails again on each tick while LoginType is ShowLoginDetails, which
    ''' keeps the session duration current.
    ''' </summary>
    Private Sub Show_Details()
        Me.LoginType = EnumLoginType.ShowLoginDetails
        Me.pnlOptionButtons.Visible = False
        DrawDetails()
        ShowAccountDetails()

        ' Set up timer
        Me.Timer.Interval = 1000 ' every second.
        Me.Timer.Enabled = True
    End Sub

    ''' <summary>
    ''' Copies the access level, expiry and auto log-off period from mLoginUser into the session,
    ''' then writes the account and session summary as markup into LoginDetails. The markup header
    ''' defines fonts F1 to F4 by name, size, style and color; each later line picks a font and an
    ''' indent and ends with \par.
    ''' </summary>
    Private Sub ShowAccountDetails()
        Dim msg As StringBuilder = New StringBuilder
        Dim accessLevelID As Short = 0
        Try
            accessLevelID = New eVal(mLoginUser.AccessLevelID).ToInt16
        Catch ex As Exception
            DebugHelper.WriteException("ShowAccountDetails() Exception:\n" & ex.Message)
            accessLevelID = New eVal(mLoginUser.AccessLevelID).ToInt16
        End Try
        Common.ActiveSession.User.AccessLevelID = mLoginUser.AccessLevelID
        ' The access-level title is looked up by ID, so the session's copy is refreshed on every
        ' timer tick along with the other fields.
        Common.ActiveSession.User.AccessLevel = Data.SysData.UofW.UserAccessLevels.GetSingleByID(accessLevelID, False).AccessLevelTitle
        Common.ActiveSession.User.ExpiryDate = New Date(mLoginUser.ExpiryDate).ToLocalTime
        Common.ActiveSession.User.AutoLogOffPeriod = mLoginUser.AutoLogOffPeriod

        Dim indent As Integer = 140

        msg.Append("\")
        msg.AppendFormat("|<F1:Calibri;{0};b;Yellow>|", sn(14))
        msg.AppendFormat("|<F2:Calibri;{0};r;White>|", sn(12))
        msg.AppendFormat("|<F3:Calibri;{0};b;White>|", sn(12))
        msg.AppendFormat("|<F4:Calibri;{0};r;LightGray>|", sn(14))
        msg.Append("\par")
        msg.Append("\pard\F1\IN5\~User Account\par")
        msg.Append("\pard\F2\IN10\~Authority:\par")
        msg.AppendFormat("\pard\F3\SLI{0}\~{1}\par", indent, Common.ActiveSession.User.AccessLevel)

        msg.Append("\PARD\F2\IN10\~Auto Log off:\par")
        msg.AppendFormat("\pard\F3\SLI{0}\~{1}  \par", indent, formatAutoLogoffPeriod(Common.ActiveSession.User.AutoLogOffPeriod))
        msg.Append("\PARD\F2\IN10\~Expires:\par")
        ' The expiry is turned into a date-only string and compared with the date token of a fixed
        ' literal; on a match the text Never Expires is shown instead of a date.
        Dim ExpiryDate As String = New daltaRaDateTime(Common.ActiveSession.User.ExpiryDate.ToLocalTime().ToString()).GetDateOnlyString()
        If ExpiryDate = "1/Jun/5001 11:15:30 AM".Split(" ")(0) Then
            msg.AppendFormat("\pard\F3\SLI{0}\~{1}\par", indent, Format("Never Expires", ""))
        Else
            msg.AppendFormat("\pard\F3\SLI{0}\~{1}\par", indent, Format(Common.ActiveSession.User.ExpiryDate, "ddd dd MMM, yyyy"))
        End If

        msg.Append("\pard\F1\DWN20\IN10\~Login Session\par")
        msg.Append("\PARD\F2\IN10\~Login Time:\par")
        msg.Append("\pard\F3\SLI" & indent.ToString() & "\~" & Format(Common.ActiveSession.User.LoginTime, "hh:mm tt - ddd dd MMM, yyyy") & "\par")

        ' The session length is the time since LoginTime, shown as hours, minutes and seconds; for
        ' example 1 hour 5 minutes 7 seconds shows as 01:05:07.
        Dim strt As TimeSpan = Now - Common.ActiveSession.User.LoginTime
        msg.Append("\PARD\F2\IN10\~Session:\par")
        msg.AppendFormat("\pard\F3\SLI{0}\~{1}\par", indent, strt.ToString("hh\:mm\:ss"))

        LoginDetails.Text = msg.ToString()
        strt = Nothing
        msg.Clear()
        msg = Nothing
    End Sub

    ''' <summary>
    ''' Turns a minute count into words. For 1500: days = 1, hours = (1500 - 1440) \ 60 = 1, minutes
    ''' = 0, giving 1 day 1 hour. For 90 the result is 1 hour and 30 minutes. Zero or negative input
    ''' gives an empty string, because no part is above zero, and any exception returns the raw
    ''' count followed by minutes.
    ''' </summary>
    Private Function formatAutoLogoffPeriod(autoLogoffPeriodInMinutes As Integer) As String
        Try
            Dim days As Integer = autoLogoffPeriodInMinutes \ 1440
            Dim hours As Integer = If(days > 0, (autoLogoffPeriodInMinutes - days * 1440) \ 60, autoLogoffPeriodInMinutes \ 60)
            Dim minutes As Integer = If(autoLogoffPeriodInMinutes > 0, autoLogoffPeriodInMinutes Mod 60, autoLogoffPeriodInMinutes)
            Dim result As String = String.Empty

            If days > 0 Then
                result = String.Format("{0} day{1}", days, If(days > 1, "s", ""))
            End If

            If hours > 0 Then
                result = result + String.Format("{0}{1} hour{2}", If(days >= 1, " ", ""), hours, If(hours > 1, "s", ""))
            End If

            If minutes > 0 Then
                result = result + String.Format("{0}{1} minute{2}", If(hours >= 1 OrElse days >= 1, " and ", ""), minutes, If(minutes > 1, "s", ""))
            End If

            Return result
        Catch
            Return String.Format("{0} minutes", autoLogoffPeriodInMinutes)
        End Try
    End Function

    ''' <summary>
    ''' Builds the details panel over the option-button area. It holds a Done button tagged
    ''' DoneDetails, which ButMainFunc_Click uses to hide the panel and bring the options back, and
    ''' the RCTextDisp that ShowAccountDetails writes into. A new panel is built each time Details
    ''' is chosen.
    ''' </summary>
    Private Sub DrawDetails()

        Me.pnlDetails = New pnl_SimplePanel
        With Me.pnlDetails
            .Parent = Me.pnlBase
            Set_SimplePanel_New(pnlDetails)
            .Left = Me.pnlOptionButtons.Left
            .Top = Me.pnlOptionButtons.Top + sn(20)
            .Width = Me.pnlOptionButtons.Width
            .Height = Me.pnlOptionButtons.Height - sn(20)
            .ColorFillSolid = Color.Transparent
        End With


        Dim butDone As New but_SimpleButton
        With butDone
            .Parent = Me.pnlDetails
            .Height = 0.9 * sbheight
            Set_FunctionButton_New(butDone)
            .Width = sn(150)
            .Left = Me.pnlBase.Width / 2 - (.Width / 2)
            .Top = Me.pnlDetails.Height - .Height - sn(15)
            .TextAlign = ContentAlignment.TopCenter
            .Text = "Done"
            .Tag = "DoneDetails"
            .Font = eFont.Font("Arial", sn(12))
            .TextAlign = ContentAlignment.MiddleCenter
            AddHandler .ButMouseUp, AddressOf ButMainFunc_Click
        End With

        Me.LoginDetails = New RCTextDisp()
        With LoginDetails
            .Parent = pnlDetails
            .FillType = RCTextDisp.eFillType.Solid
            .ColorFillSolid = Color.Transparent
            .BorderShow = False
            .BorderWidth = 0
            .Corners.All = 0
            .Top = 0
            .Left = sn(10)
            .Width = Me.pnlDetails.Width - (.Left * 2)
            .TextAlign = ContentAlignment.TopLeft
            .Height = Me.pnlDetails.Height - .Top - sn(10)
        End With

    End Sub

    ''' <summary>
    ''' Places the message directly under the username entry and sizes it to the measured text,
    ''' capped at the height it was created with, so longer text is clipped. The password SetButton
    ''' routines read its visibility, Top and Height, so a message must be shown before they run if
    ''' the fields are to sit below it.
    ''' </summary>
    Private Sub ShowMsg(Msg As String)
        Me.pnlMsg.Visible = True
        Me.pnlMsg.Text = Msg
        Me.pnlMsg.TextAlign = ContentAlignment.TopLeft
        Me.pnlMsg.Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
        Dim height As Integer = GetTextHeight(Msg, pnlMsg, Me.pnlMsg.Font)
        If height < sn(80) Then
            Me.pnlMsg.Height = height
        Else
            Me.pnlMsg.Height = sn(80)
        End If
    End Sub

    ''' <summary>
    ''' Hiding the panel also makes the SetButton routines place the password field straight under
    ''' the username again.
    ''' </summary>
    Private Sub ClearMsg()
        Me.pnlMsg.Text = ""
        Me.pnlMsg.Visible = False
    End Sub

    ''' <summary>
    ''' Reset flow without a temporary password: the user enters the current password first, and
    ''' butPassword_Click enables the new and confirm fields only after it checks out.
    ''' </summary>
    Private Sub Show_ResetPassword(msg As String)
        Try
            Me.LoginStatus = Common.EnumUserStatus.ResetPassword
            ShowMsg(msg)
            SetButton_CurrPassword(True, True)
            SetButton_NewPassword(False, False)
            SetButton_ConfirmPassword(False, False)
            DrawMainFuncButs()
            UpdateMainFuncButs()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reset flow with a temporary password: the first field asks for the temporary password, which
    ''' CheckUserPassword checks with usingTempPassword before the new pair is enabled.
    ''' </summary>
    Private Sub Show_ResetPasswordWithTempPassword(msg As String)
        Try
            Me.LoginStatus = Common.EnumUserStatus.ResetPasswordWithTmpPassword
            ShowMsg(msg)
            SetButton_TempPassword(True, True)
            SetButton_NewPassword(False, False)
            SetButton_ConfirmPassword(False, False)
            DrawMainFuncButs()
            UpdateMainFuncButs()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' New account without a temporary password: the password field is hidden and the new password
    ''' is asked for at once; the confirm field stays disabled until a new password has been
    ''' entered.
    ''' </summary>
    Private Sub Show_NewUser(msg As String)

        Try
            Me.LoginStatus = Common.EnumUserStatus.NewUserNoTmpPassword
            ShowMsg(msg)
            Me.butPassWord.Visible = False
            SetButton_NewPassword(True, True)
            SetButton_ConfirmPassword(False, False)
            DrawMainFuncButs()
            UpdateMainFuncButs()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same NewUserNoTmpPassword status as Show_NewUser; the handlers tell the two apart
    ''' by whether mLoginUser.TemporaryPassword is empty.
    ''' </summary>
    Private Sub Show_NewUserTemp(msg As String)
        Try
            Me.LoginStatus = Common.EnumUserStatus.NewUserNoTmpPassword
            ShowMsg(msg)
            SetButton_TempPassword(True, True)
            SetButton_NewPassword(False, False)
            SetButton_ConfirmPassword(False, False)
            DrawMainFuncButs()
            UpdateMainFuncButs()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the on-screen keyboard for a typed username and handles the reply left in
    ''' Msg.dialogMessage. An empty reply resets the username prompt and clears any password and
    ''' signing comments. A name is looked up and checked by CheckForUsernameErrors, and on success
    ''' passed to UserSelected. A separate path handles the reply while the session is locked.
    ''' </summary>
    Private Sub butUser_Click(sender As but_ListButton, e As EventArgs)
        Try
            Dim prompt As String = ""
            ' Specify number of characters for username field
            Dim userText As String() = "nvarchar(100)".Split("("c) ' split and get simple data type nvarchar(x)
            ' Length limit from the literal type text: splitting at the parenthesis gives 100),
            ' trimming gives 100, and subtracting 1 gives 99; VB converts the string to a number
            ' for the subtraction.
            Dim charsCount As Integer = Convert.ToInt32(userText(1).Trim(")"c) - 1)
            SetButton_User(True, False)
            KB_Alpha.Display(Me.MyOwner, sender, True, "Enter Username ", "", KB_Enter.AlphaEntry, "Enter",
                             Nothing,
                             charsCount, False, False, ScrollBars.None, 14, 3)

            If Me.TopMost Then KB_Alpha.TopMost = True

            KB_Alpha.ShowDialog()

            ' While the session is locked the reply is checked the same way, but UserSelected runs
            ' without the signing and default-user handling further down.
            If Common.ActiveSession.User.IsLocked Then
                If String.IsNullOrEmpty(Msg.dialogMessage) Then
                    SetButton_User(True, True)

                Else
                    Dim foundUser As DbUser = SysData.UofW.UserRepository.GetSingle(Msg.dialogMessage, False)
                    Dim errMsg = Me.CheckForUsernameErrors(foundUser, Msg.dialogMessage)

                    If errMsg <> String.Empty AndAlso errMsg <> "IGNORE" Then
                        ShowErrorMessage("Error||User '" & Common.Msg.dialogMessage & "' " & errMsg)
                        SetButton_User(True, True)
                        SetButton_Password(False, False)
                        Common.Msg.dialogMessage = ""
                        Exit Sub
                    End If
                    ' SetButton_User without highlight clears AuxText, so the chosen name is
                    ' written into AuxText only after it; swapping these lines would blank the
                    ' shown name.
                    SetButton_User(True, False)
                    UserSelected(Msg.dialogMessage)
                    Me.butUserEntry.AuxText = Msg.dialogMessage
                    Exit Sub
                End If
                If Me.butPassWord.Enabled Then SetButton_Password(False, False)
                Exit Sub
            End If
            KB_Alpha.TopMost = False
            If String.IsNullOrEmpty(Msg.dialogMessage) Then

                ' Empty reply: if no password was asked for yet, only the username is prompted
                ' again. If one was, the typed password is also wiped and its field disabled. In
                ' signing mode the comment controls are disabled and cleared as well.
                If butPassWord.Enabled = False Then

                    If Me.LoginType = EnumLoginType.ElectronicSignature Then
                        Me.es_Comment_TextBox.Text = ""

                        If Not Me.es_DisablePredefinedCommentSelection Then
                            Me.es_PredefinedComments_List.AuxText = ""
                        End If

                    End If

                    SetButton_User(True, True)
                    Exit Sub
                ElseIf butPassWord.Enabled Then

                    Me.PassWord = ""
                    Me.butPassWord.AuxText = ""
                    butPassWord.Enabled = False
                    SetButton_User(True, True)
                    SetButton_Password(False, False)

                    If Me.LoginType = EnumLoginType.ElectronicSignature Then

                        Me.Update_CommentsControls_State(False)

                        Me.es_Comment_TextBox.Text = ""

                        If Not Me.es_DisablePredefinedCommentSelection Then
                            Me.es_PredefinedComments_List.AuxText = ""
                        End If

                    End If

                    Exit Sub
                End If
                Me.Close()
                Me.Dispose()
                Exit Sub
            Else
                Dim tempUserName As String = Msg.dialogMessage

                Dim foundUser As DbUser = SysData.UofW.UserRepository.GetSingle(Msg.dialogMessage, False)

                ' If we are Electronic signing then
                ' only a Active User can sign, not a locked user
                If Me.LoginType = EnumLoginType.ElectronicSignature Then
                    ' A signing user must exist and have ActiveUser status. For an unknown name
                    ' the password and the Sign button are disabled here, and
                    ' CheckForUsernameErrors below reports it as not existing.
                    If Not IsNothing(foundUser) Then
                        If foundUser.Status <> EnumUserStatus.ActiveUser Then
                            ShowErrorMessage("Error||User '" & Common.Msg.dialogMessage & "' is not active. Select an active user to sign.")
                            SetButton_User(True, True)
                            SetButton_Password(False, False)
                            Common.Msg.dialogMessage = ""
                            Exit Sub
                        End If
                    Else
                        Me.PassWord = ""
                        Me.butPassWord.AuxText = ""
                        Me.butPassWord.Enabled = False
                        Me.butMainFunc(2).Enabled = False ' disable the SIGN button
                        Me.Update_CommentsControls_State(False)
                    End If
                End If


                Dim errMsg = Me.CheckForUsernameErrors(foundUser, tempUserName)

                ' IGNORE lets the name through as if there were no error; only a real message
                ' stops the selection and resets both fields.
                If errMsg <> String.Empty AndAlso errMsg <> "IGNORE" Then
                    ShowErrorMessage("Error||User '" & Common.Msg.dialogMessage & "' " & errMsg)
                    SetButton_User(True, True)
                    SetButton_Password(False, False)
                    Common.Msg.dialogMessage = ""
                    Exit Sub
                End If
                SetButton_User(True, False)

                ' In default-user mode UserSelected is told to switch LoginType to Login, so a
                ' named user chosen there gets the normal login flow.
                Dim dftUsr As Boolean = False
                If Me.LoginType = EnumLoginType.DefaultUserLogin Then dftUsr = True
                UserSelected(Msg.dialogMessage, dftUsr)
                Me.butUserEntry.AuxText = Msg.dialogMessage

            End If
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns an empty string when the name may be used, a suffix to append after the quoted name,
    ''' or the marker IGNORE. The typed name must equal the stored Username under the &lt;&gt;
    ''' operator, so case handling follows the project's Option Compare setting. In unlock mode a
    ''' different non-admin user is refused only while the Workflow_Editor form is active, and
    ''' passes as IGNORE otherwise.
    ''' </summary>
    Private Function CheckForUsernameErrors(user As DbUser, typedUser As String) As String
        Dim msg = String.Empty

        If IsNothing(user) Then
            msg = "does not exist!"
        ElseIf typedUser <> user.Username Or user.Status = EnumUserStatus.Archived Then
            msg = "does not exist!"
        ElseIf LoginType = EnumLoginType.UnLockInterface AndAlso ((user.Username <> ActiveSession.User.Username) AndAlso (Not UserModel.IsAdmin(user.AccessLevelID))) Then

            If Graphics_Interpreter.Active_Form.Name = "Workflow_Editor" Then
                msg = "is not the previous logged-in user and does not have Administrator Access Level. " &
                    ControlChars.NewLine & ControlChars.NewLine &
                    "Please contact the previously logged-in user or an Administrator to unlock the interface."
            Else
                msg = "IGNORE"
            End If

        ElseIf user.Status = EnumUserStatus.NewUserNoTmpPassword AndAlso
                LoginType = EnumLoginType.UnLockInterface Then
            msg = "is a new user that has not been activated and cannot be used to unlock the interface."
        End If
        Return msg
    End Function


    ''' <summary>
    ''' Rebuilds the bottom buttons for the current LoginType and, in Login mode, for LoginStatus.
    ''' Slots 1 and 2 are hidden and cleared first with errors ignored, then CreateMenuStrip_new
    ''' fills butMainFunc from index 1 with bCount buttons. Each ButtonProperties starts with a
    ''' width percentage, and the widths in each case add up to 100. The Tag strings are the
    ''' commands ButMainFunc_Click dispatches on. Statuses without a case leave bCount at 0 and draw
    ''' no buttons.
    ''' </summary>
    Private Sub DrawMainFuncButs()
        Dim i As Integer
        Dim bCount As Integer = 0
        Dim butList(2) As ButtonProperties

        On Error Resume Next
        For i = 1 To 2
            If IsNothing(Me.butMainFunc(i)) Then
            Else
                Me.butMainFunc(i).Hide()
                Me.butMainFunc(i) = Nothing
            End If
        Next

        On Error GoTo 0

        Dim mygutter As Integer = Me.gutter

        Select Case LoginType
            Case EnumLoginType.Login

                Select Case Me.LoginStatus
                    Case EnumUserStatus.ActiveUser
                        butList(1) = New ButtonProperties(100, True, "Cancel", "Cancel")
                        bCount = 1
                    Case EnumUserStatus.Expired
                        butList(1) = New ButtonProperties(100, True, "Continue", "Continue")
                        bCount = 1
                    Case EnumUserStatus.NewUserNoTmpPassword,
                        EnumUserStatus.ResetPassword,
                        EnumUserStatus.ResetPasswordWithTmpPassword
                        butList(1) = New ButtonProperties(50, True, "Cancel", "Cancel")
                        butList(2) = New ButtonProperties(50, False, "Log In", "LogIn")

                        bCount = 2
                    Case EnumUserStatus.Suspended
                    Case EnumUserStatus.Archived
                    Case EnumUserStatus.ResetPasswordForce
                        butList(1) = New ButtonProperties(50, True, "Cancel", "Cancel")
                        butList(2) = New ButtonProperties(50, False, "Change", "Change")
                        bCount = 2
                    Case EnumUserStatus.ActiveTemporary
                        butList(1) = New ButtonProperties(40, True, "Cancel", "Cancel")
                        bCount = 1
                End Select

            Case EnumLoginType.UnLockInterface
                butList(1) = New ButtonProperties(50, True, "Cancel", "Cancel")
                butList(2) = New ButtonProperties(50, False, "Unlock", "Unlock")
                bCount = 2
            Case EnumLoginType.ChangePassword
                butList(1) = New ButtonProperties(50, True, "Cancel", "Cancel")
                butList(2) = New ButtonProperties(50, False, "Change", "Change")
                bCount = 2
            Case EnumLoginType.ShowLoginDetails
                butList(1) = New ButtonProperties(100, True, "Done", "Done")
                bCount = 1
            Case EnumLoginType.StartupLogin
                If ActiveSession.User.Username = "DefaultUser" Then
                    butList(1) = New ButtonProperties(100, True, "Cancel", "Cancel")
                    bCount = 1
                Else
                    butList(1) = New ButtonProperties(100, True, "Exit Software", "Exit")
                    bCount = 1
                End If
            Case EnumLoginType.ElectronicSignature
                butList(1) = New ButtonProperties(50, True, "Cancel", "Cancel")
                butList(2) = New ButtonProperties(50, False, "Sign", "Sign")
                bCount = 2
            Case EnumLoginType.DefaultUserLogin
                butList(1) = New ButtonProperties(40, True, "Exit Software", "Exit")
                butList(2) = New ButtonProperties(60, False, "Log In", "LogIn")
                bCount = 2
        End Select

        Me.pnlMainFunc.Visible = True

        FunctionButtons.CreateMenuStrip_new(pnlMainFunc, butList, butMainFunc,
                                    MeasureType.Percentage, 1, bCount)

        ' Handlers are attached to the newly created buttons on every rebuild, since the previous
        ' instances were discarded at the top.
        For i = 1 To bCount
            AddHandler Me.butMainFunc(i).ButMouseUp, AddressOf ButMainFunc_Click
            Me.butMainFunc(i).CanLock = False
            Me.butMainFunc(i).Show()
            Me.butMainFunc(i).Visible = True
        Next

    End Sub

    ''' <summary>
    ''' Shows the error overlay, locks the entry buttons and hides the action strip until
    ''' ButExit_Click. The message prefix picks the header: Error|| gives a red ERROR, Warning|| an
    ''' orange WARNING, any other Title|| an orange header with that title, and text without ||
    ''' hides the header. The remaining text is also logged and written to the audit trail as a
    ''' login error.
    ''' </summary>
    Private Sub ShowErrorMessage(ByVal msg As String)
        DebugHelper.WriteDebugError(msg)
        Try
            ' Set form up for error display
            lockButtons(True)
            Me.pnlMainFunc.Visible = False

            If msg.ToUpper().StartsWith("ERROR||") Then
                With Me.pnlHead
                    .Text = "ERROR"
                    msg = GetSplit(1, msg, "||")
                    .ColorFillSolid = Color.Red
                    .Update()
                End With
            ElseIf msg.ToUpper().StartsWith("WARNING||") Then
                With Me.pnlHead
                    .Text = "WARNING"
                    msg = GetSplit(1, msg, "||")
                    .ColorFillSolid = Color.DarkOrange
                    .Update()
                End With
            ElseIf msg.Contains("||") Then
                ' For example Account Expired||text gives the header Account Expired above the
                ' text.
                With Me.pnlHead
                    .Text = GetSplit(0, msg, "||")
                    msg = GetSplit(1, msg, "||")
                    .ColorFillSolid = Color.DarkOrange
                    .Update()
                End With
            Else
                With Me.pnlHead
                    .Visible = False
                End With
            End If

            ' Display the error message
            Me.pnlErr.Visible = True
            Me.pnlErr.Text = msg

            ' Write Audit Trail
            AuditTrailsModel.ReportAction("Login",
                                          "Login",
                                          EnumAuditEventLabel.Login_Error.ToString, msg)

            Me.pnlErr.BringToFront()
            Me.pnlErr.Update()

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Locks or unlocks the username button and all three password buttons together; the password
    ''' trio is skipped when butPassWord was never built.
    ''' </summary>
    Private Sub lockButtons(status As Boolean)
        If Not IsNothing(Me.butUserEntry) Then
            Me.butUserEntry.CanLock = status
            Me.butUserEntry.Locked = status
        End If

        If Not IsNothing(Me.butPassWord) Then
            Me.butPassWord.CanLock = status
            Me.butPassWord.Locked = status

            Me.ButPassword_New.CanLock = status
            Me.ButPassword_New.Locked = status

            Me.ButPassword_Confirm.CanLock = status
            Me.ButPassword_Confirm.Locked = status
        End If

    End Sub
    'ResetLogin  'username reset to the base
    Private Sub ResetLogin(Optional Status As EnumUserStatus = Nothing)

        ' Clears the typed passwords for the given status, or for the current LoginStatus, and
        ' restores the prompts. Nothing converts to zero for an enum parameter, so both the
        ' default and an explicit zero value fall back to LoginStatus. For a new user the
        ' temporary-password prompt returns only when the account has a temporary password;
        ' otherwise the new pair is prompted again.
        Try

            If IsNothing(Status) Or Status = Nothing Then Status = Me.LoginStatus

            Select Case Status

                Case EnumUserStatus.ActiveUser
                    Me.PassWord = ""
                    DisplayPassword(Me.butPassWord, Me.PassWord)
                    SetButton_Password(True, True)
                Case EnumUserStatus.NewUserNoTmpPassword
                    If Me.mLoginUser.TemporaryPassword <> "" Then
                        Me.PassWord = ""
                        Me.DisplayPassword(Me.butPassWord, Me.PassWord)
                        Me.SetButton_TempPassword(True, True)
                        Me.PassWord_new = ""
                        Me.DisplayPassword(Me.ButPassword_New, Me.PassWord_new)
                        Me.SetButton_NewPassword(False, False)
                        Me.PassWord_confirm = ""
                        Me.DisplayPassword(Me.ButPassword_Confirm, Me.PassWord_confirm)
                        Me.SetButton_ConfirmPassword(False, False)
                    Else
                        Me.PassWord_new = ""
                        Me.DisplayPassword(Me.ButPassword_New, Me.PassWord_new)
                        Me.SetButton_NewPassword(True, True)
                        Me.PassWord_confirm = ""
                        Me.DisplayPassword(Me.ButPassword_Confirm, Me.PassWord_confirm)
                        Me.SetButton_ConfirmPassword(True, False)
                    End If
                ' For the reset statuses the first field goes back to the temporary prompt only
                ' for ResetPasswordWithTmpPassword; the new and confirm fields are cleared and
                ' disabled until the first entry is accepted again.
                Case EnumUserStatus.ResetPassword,
                    EnumUserStatus.ResetPasswordWithTmpPassword,
                    EnumUserStatus.ResetPasswordForce
                    Me.PassWord = ""
                    Me.DisplayPassword(Me.butPassWord, Me.PassWord)
                    If Status = EnumUserStatus.ResetPasswordWithTmpPassword Then
                        Me.SetButton_TempPassword(True, True)
                    Else
                        Me.SetButton_CurrPassword(True, True)
                    End If
                    Me.PassWord_new = ""
                    Me.DisplayPassword(Me.ButPassword_New, Me.PassWord_new)
                    Me.SetButton_NewPassword(False, False)
                    Me.PassWord_confirm = ""
                    Me.DisplayPassword(Me.ButPassword_Confirm, Me.PassWord_confirm)
                    Me.SetButton_ConfirmPassword(False, False)

            End Select
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Dispatches the bottom buttons by Tag. The login branch checks the entered passwords against
    ''' the account status and, on success, ends in DoSysLogin and closes the form. Cancel, Done and
    ''' Exit leave the dialog, DoneDetails and Continue switch views, and Sign confirms and returns
    ''' the signature. Every path is inside the Try, so an exception is logged and the dialog stays
    ''' open.
    ''' </summary>
    Public Sub ButMainFunc_Click(sender As but_SimpleButton, e As EventArgs)
        Try
            Select Case CStr(sender.Tag)

                ' LOGIN ==========================================================================================================================================================================================================
                Case "LogIn"
                    If Me.LoginType = EnumLoginType.DefaultUserLogin Then
                        If UserName = "DefaultUser" Then
                            DoSysLogin("DefaultUser", "")
                            Me.Close()
                            Me.Dispose()
                            Exit Sub
                        End If
                    End If


                    ' A reset account that has a temporary password is handled as
                    ' ResetPasswordWithTmpPassword, so its first field is checked as the temporary
                    ' password.
                    If Me.LoginStatus = EnumUserStatus.ResetPassword And Me.mLoginUser.TemporaryPassword <> "" Then
                        Me.LoginStatus = EnumUserStatus.ResetPasswordWithTmpPassword
                    End If

                    Select Case Me.LoginStatus
                        Case EnumUserStatus.ActiveUser
                            If Me.CheckUserPassword(Me.PassWord) Then
                                DoSysLogin(Me.UserName, Me.PassWord)
                                Me.Close()
                                Me.Dispose()
                            End If
                        ' New account: only the new pair is compared, and ChangePassword validates
                        ' and stores it before the user is logged in with the new password. A
                        ' mismatch shows an error and clears the pair through ResetLogin.
                        Case EnumUserStatus.NewUserNoTmpPassword ' User not been enabled or password reset
                            If Me.PassWord_new <> Me.PassWord_confirm Then
                                ShowErrorMessage("Error||The passwords did not match")
                                ResetLogin()
                            Else
                                If Me.ChangePassword(Me.mLoginUser.Username, Me.PassWord_new) Then
                                    DoSysLogin(Me.UserName, Me.PassWord_new)
                                    Me.Close()
                                    Me.Dispose()
                                End If
                            End If
                        ' Reset without a temporary password: the current password must check out
                        ' first; a failed check has already shown its own error and counted the
                        ' attempt inside CheckUserPassword.
                        Case EnumUserStatus.ResetPassword
                            If Me.CheckUserPassword(Me.PassWord) Then
                                If Me.PassWord_new <> Me.PassWord_confirm Then
                                    ShowErrorMessage("Error||The passwords did not match")
                                    ResetLogin()

                                Else
                                    If Me.ChangePassword(Me.mLoginUser.Username, Me.PassWord_new) Then
                                        DoSysLogin(Me.UserName, Me.PassWord_new)
                                        Me.Close()
                                        Me.Dispose()
                                    End If
                                End If
                            End If

                        ' The temporary password is checked with usingTempPassword, which skips
                        ' the expiry and suspension tests made for normal passwords.
                        Case EnumUserStatus.ResetPasswordWithTmpPassword
                            If Me.CheckUserPassword(Me.PassWord, True) = True Then
                                If Me.mLoginUser.TemporaryPassword <> "" Then
                                    Me.LoginStatus = EnumUserStatus.ResetPasswordWithTmpPassword
                                End If
                                If Me.PassWord_new <> Me.PassWord_confirm Then
                                    ShowErrorMessage("Error||The passwords did not match")
                                    ResetLogin()

                                Else
                                    If Me.ChangePassword(Me.mLoginUser.Username, Me.PassWord_new) Then
                                        DoSysLogin(Me.UserName, Me.PassWord_new)
                                        Me.Close()
                                        Me.Dispose()
                                    End If
                                End If
                            End If

                        ' An expired account does nothing on Log In; after Show_Expired its only
                        ' button is Continue.
                        Case EnumUserStatus.Expired
                            Exit Sub

                    End Select

                    ' CHANGE ==========================================================================================================================================================================================================
                Case "Change"
                    ' Change from the menu checks the current password again. A mismatch of the
                    ' new pair returns without clearing the fields, so the user can enter the
                    ' confirmation again.
                    If Me.CheckUserPassword(Me.PassWord) Then
                        Me.LoginStatus = EnumUserStatus.ResetPasswordForce
                        If Me.PassWord_new <> Me.PassWord_confirm Then
                            ShowErrorMessage("Error||The passwords did not match")
                            Exit Sub
                        Else
                            If Me.ChangePassword(Me.mLoginUser.Username, Me.PassWord_new) Then
                                DoSysLogin(Me.UserName, Me.PassWord_new)
                                Me.Close()
                                Me.Dispose()
                            End If
                        End If
                    End If

                    ' CANCEL ==========================================================================================================================================================================================================
                Case "Cancel"

                    ' ELECTRONIC SIGNING: If the password or some comments have been typed and the 'Cancel' option has been selected then
                    ' force the user to confirm that cancel should be selected otherwise the password and the typed comments will be lost
                    If (Me.LoginType = EnumLoginType.ElectronicSignature) Then
                        ' And binds tighter than Or, so confirmation is asked when the password is
                        ' valid and a comment is typed, or whenever a reason is set; for example a
                        ' chosen reason with an empty comment still asks. The password check also
                        ' redraws its masked dots.
                        If (Me.CheckUserPassword(Me.PassWord) And Me.es_Comment_TextBox.Text.Length > 0 Or Me.es_PredefinedComments_List.AuxText.Length > 0) Then
                            Msg.dialogMessage = ""
                            Msg.dialogReply = DialogResult.None
                            FrmDialog.DisplayMessage("Are you sure you wish to Cancel Signing Session?", "Yes" & "|" & "No, Continue With Signing", _
                                                    Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)

                            FrmDialog.ShowDialog(Me)

                            ' Any answer other than Yes keeps the dialog and the typed data; Msg
                            ' is reset so a later handler cannot read the stale reply.
                            If Msg.dialogReply <> DialogResult.Yes Then
                                Msg.dialogMessage = ""
                                Msg.dialogReply = DialogResult.None
                                Exit Sub
                            End If
                        End If
                        Msg.dialogReply = DialogResult.None
                        Msg.dialogMessage = ""
                        Me.es_PredefinedComments_List.AuxText = ""
                        Me.es_Comment_TextBox.Text = ""
                    End If

                    Me.Close()
                    Me.Dispose()

                    ' DONE ==========================================================================================================================================================================================================
                Case "Done"
                    Me.Close()
                    Me.Dispose()

                    ' DETAILS ==========================================================================================================================================================================================================
                Case "DoneDetails"
                    Me.pnlDetails.Visible = False
                    Me.pnlOptionButtons.Visible = True

                    ' CONTINUE New User ==========================================================================================================================================================================================================
                Case "Continue"
                    ' Continue, shown for an expired account, treats the dialog as a fresh active
                    ' login and goes back to the username prompt.
                    ClearMsg()
                    Me.LoginStatus = EnumUserStatus.ActiveUser
                    Show_Login(, )

                    '   Sign Login =========================================================================================================================================================================================================
                Case "Sign"
                    ' The password is checked again before signing. The confirm dialog lists the
                    ' user, the document from the header Tag, the reason and the comment. After it
                    ' closes, a locked software state stops the signing, and Cancel resets Msg and
                    ' keeps the dialog. Any other reply leaves username|reason|comment in
                    ' Msg.dialogMessage for the caller, writes the signing audit record and
                    ' closes.
                    If Me.CheckUserPassword(Me.PassWord) Then
                        AuditTrailsModel.ReportAction("Navigate", "",
                                                      EnumAuditEventLabel.Navigation_Request_Accepted_Sign.ToString(), sender.Text)

                        Common.Msg.dialogMessage = ""
                        Common.Msg.dialogReply = DialogResult.None

                        ' The confirm text joins its lines with vbCrLf: a padded heading, a rule
                        ' line made of one repeated character, then the user, document, reason and
                        ' comment rows, and a closing blank line.
                        Dim confirmMsg As String = String.Format("{0}{6}{1}{6}{2}{6}{3}{6}{4}{6}{5}{6}{6}",
                              New String(ChrW(160), 47) & "Please confirm below details are correct then click 'Confirm' to sign",
                                                     New String(ChrW(160), 3) & New String(ChrW(9472), 93), "USER             ► " & Me.mLoginUser.Username,
                                                     "DOCUMENT ► " & pnlHeader.Tag, "REASON        ► " & Me.es_List.Selection,
                                                     "COMMENT   ► " & es_Comment_TextBox.Text, vbCrLf)

                        FrmDialog.DisplayMessage(confirmMsg, "Confirm" & "|" & "Cancel", Me, "", -1, -1, True, False, False, "", Nothing, True, False, ContentAlignment.TopCenter)

                        ' To fit document name in one line
                        FrmDialog.Dialog.TextAlign = ContentAlignment.MiddleLeft

                        FrmDialog.ShowDialog(Me)

                        ' SoftwareLocked is checked after the modal dialog returns, since the
                        ' interface may have been locked while it was open; signing then stops
                        ' without a reply.
                        If SoftwareLocked(True) Then
                            Exit Sub
                        End If

                        ' Audit Trail Record signing request response
                        AuditTrailsModel.ReportAction("Navigate", "",
                                                       EnumAuditEventLabel.Navigation_Request_Accepted_Sign.ToString(),
                                                       Msg.dialogReply)

                        If Msg.dialogReply <> DialogResult.Cancel Then

                            ' reset any coded messages 
                            Common.Msg.dialogReply = DialogResult.None

                            ' return the username, reason and comment in the dialog message
                            Common.Msg.dialogMessage = String.Format("{0}|{1}|{2}", Common.ActiveSession.User.Username,
                                                                     Me.es_List.Selection, Me.es_Comment_TextBox.Text)


                            AuditTrailsModel.ReportAction("Sign Record",
                                                          CStr(pnlHeader.Tag),
                                                          EnumAuditEventLabel.Navigation_Request_Response_User_Data.ToString(),
                                                          Me.mLoginUser.Username,
                                                          pnlHeader.Tag, Me.es_List.Selection,
                                                          Me.es_Comment_TextBox.Text)


                            Me.Close()
                            Me.Dispose()
                        Else
                            ' reset any coded messages 
                            Common.Msg.dialogMessage = ""
                            Common.Msg.dialogReply = DialogResult.None
                            Exit Sub
                        End If
                    End If

                    '   LOGIN =========================================================================================================================================================================================================
                Case "Login"
                    If Me.LoginType = EnumLoginType.DefaultUserLogin And ActiveSession.User.Username = "DefaultUser" Then
                        DoSysLogin("DefaultUser", "")
                        Me.Close()
                        Me.Dispose()
                    End If
                    '   EXIT =========================================================================================================================================================================================================
                Case "Exit"
                    ' EXIT in Msg.dialogMessage tells the caller that the user chose to leave the
                    ' software from this dialog.
                    Common.Msg.dialogMessage = "EXIT"
                    Main.DoExitSoftware(Nothing, False, Me)
                    Exit Sub
            End Select

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Validates and stores a new password. The history shifts by one slot, PW_4 into PW_5 and so
    ''' on down to Password into PW_1. The new value goes to NewPassword, the temporary password is
    ''' cleared and the account becomes ActiveUser. When ValidatePassword refuses the password it
    ''' shows its own error, and ResetLogin clears the fields.
    ''' </summary>
    Private Function ChangePassword(userName As String, newPWord As String) As Boolean
        Try
            If Not Data.SysData.UofW.UserRepository.Contains(userName) Then
                DebugHelper.WriteDebugError(String.Format("Change Password failed to locate userAccountID={0}", userName))
                ShowErrorMessage("Error||Failed to update the password.")
                Return False
            ElseIf Not ValidatePassword(newPWord, userName) Then
                ResetLogin()
                Return False
            Else
                Dim userAccount As DbUser = Data.SysData.UofW.UserRepository.GetSingle(userName)
                userAccount.PW_5 = userAccount.PW_4
                userAccount.PW_4 = userAccount.PW_3
                userAccount.PW_3 = userAccount.PW_2
                userAccount.PW_2 = userAccount.PW_1
                userAccount.PW_1 = userAccount.Password
                userAccount.NewPassword = newPWord
                userAccount.TemporaryPassword = ""
                userAccount.Status = EnumUserStatus.ActiveUser
                ' One SaveChanges writes the history shift, the new password, the cleared
                ' temporary password and the status together.
                Data.SysData.UofW.UserRepository.SaveChanges()
                DebugHelper.WriteDebugInfo(String.Format("Password for '{0}' changed", userAccount.FullName))

                ' Write Audit Trail
                AuditTrailsModel.ReportAction("Login", "User Session",
                                              EnumAuditEventLabel.User_Password_Update.ToString, userAccount.Username)

                Return True

            End If
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
        Return False
    End Function

    ' Validates a new password against the recently used passwords and the configured format
    Private Function ValidatePassword(newPWord As String, userName As String) As Boolean
        ' The new password is hashed by PasswordManager together with the user name and compared
        ' with the stored hash and the five history slots, so any of the last six passwords is
        ' refused. The UPWFormat setting holds a minimum length before a dash and format letters
        ' after it.
        Dim userRecord As DbUser = Data.SysData.UofW.UserRepository.GetSingle(userName)

        Dim newPWordHashed As String = PasswordManager.Instance.GeneratePasswordHash(newPWord, userName)

        Dim pWordOK As Boolean = True
        ' Check if password has been recently used
        If newPWordHashed = userRecord.Password Then
            pWordOK = False
        ElseIf newPWordHashed = userRecord.PW_1 Then
            pWordOK = False
        ElseIf newPWordHashed = userRecord.PW_2 Then
            pWordOK = False
        ElseIf newPWordHashed = userRecord.PW_3 Then
            pWordOK = False
        ElseIf newPWordHashed = userRecord.PW_4 Then
            pWordOK = False
        ElseIf newPWordHashed = userRecord.PW_5 Then
            pWordOK = False
        End If

        If pWordOK = False Then
            DebugHelper.WriteDebugError(String.Format("Changed Password previously used by userName={0}", userName))
            ShowErrorMessage("Error||Use a password that has not been used recently")
            Return False
        End If

        ' Format letters: a asks for a lowercase letter, A for an uppercase letter, 0 for a digit
        ' and @ for a special character; for example a setting of 8-aA0 means at least eight
        ' characters with one of each of the first three kinds.
        Dim settingsPwordFormat As String = Data.SysData.UofW.Settings.GetSingle("UPWFormat").Value
        Dim minPwdLength As Integer = GetSplit(0, settingsPwordFormat, "-", False)
        Dim pwdFormat As String = GetSplit(1, settingsPwordFormat, "-", False)
        ' Check that password is long enough

        If newPWord.Length < minPwdLength Then
            DebugHelper.WriteDebugError(String.Format("Changed Password for userName={0} is not required length of {1}", userName, minPwdLength))
            pWordOK = False
        End If

        ' Check for required characters
        Dim reqFormatCount As Integer = 0

        Dim reqFormats As String = ""
        Dim ix As Integer
        Dim x As Integer
        Dim imLowerCase = False, imUpperCase = False, imNumeric = False, imNonAlpha = False
        If pwdFormat.Contains("a") Then
            imLowerCase = True
            reqFormatCount += 1
            reqFormats += "at least one lowercase letter" & vbCrLf
        End If

        If pwdFormat.Contains("A") Then
            imUpperCase = True
            reqFormatCount += 1
            reqFormats += " at least one uppercase letters" & vbCrLf
        End If

        If pwdFormat.Contains("0") Then
            imNumeric = True
            reqFormatCount += 1
            reqFormats += " at least one number" & vbCrLf
        End If

        If pwdFormat.Contains("@") Then
            imNonAlpha = True
            reqFormatCount += 1
            reqFormats += " at least one special character: " & Environment.NewLine & _
                            KB_Alpha.GetSpecialChars() & vbCrLf
        End If

        ' Each required kind is counted once, because its flag is cleared when first met, and the
        ' scan stops as soon as all are found. For aA0 and abc123, a counts as lowercase and 1 as
        ' a digit; with no uppercase the count ends at 2 of 3 and the password fails. When the
        ' format asks for nothing, the first character already meets the zero count.
        If pWordOK Then
            ' Check if required char's exist
            pWordOK = False
            Dim foundFormatCount As Integer = 0
            For x = 1 To newPWord.Length
                ix = Asc(Mid$(newPWord, x, 1))
                If imLowerCase And (ix >= Asc("a") And ix <= Asc("z")) Then
                    foundFormatCount += 1
                    imLowerCase = False
                ElseIf imUpperCase And (ix >= Asc("A") And ix <= Asc("Z")) Then
                    foundFormatCount += 1
                    imUpperCase = False
                ElseIf imNumeric And (ix >= Asc("0") And ix <= Asc(CStr(9))) Then
                    foundFormatCount += 1
                    imNumeric = False
                ElseIf imNonAlpha And ((ix >= Asc("!") And ix <= Asc("/")) Or _
                                       (ix >= Asc(":") And ix <= Asc("@")) Or _
                                       (ix >= Asc("[") And ix <= Asc("_"))) Then
                    ' Special characters are the ASCII ranges ! to /, : to @ and [ to _;
                    ' characters outside these ranges, such as braces or a tilde, do not count.
                    foundFormatCount += 1
                    imNonAlpha = False
                End If
                If foundFormatCount = reqFormatCount Then
                    pWordOK = True
                    Exit For
                End If
            Next x
            If pWordOK = False Then
                DebugHelper.WriteDebugError(String.Format("Changed Password for userName={0} not correct length or format: {1}", userName, settingsPwordFormat))
            End If
        End If
        If pWordOK = False Then
            ' The message gives the minimum length and, when the format asks for any kinds,
            ' appends the list of required kinds built above.
            Dim err As String = String.Format("Error||Use a password that is at least {1} characters long", vbCrLf, minPwdLength)
            If reqFormats <> "" Then
                err += String.Format(" and contains: {0}{1}", vbCrLf, reqFormats)
            End If
            ShowErrorMessage(err)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Main step after a username is chosen: resets the password fields, loads the account and its
    ''' status, then shows the fields that status needs. An unknown name leaves mLoginUser empty and
    ''' still prompts for a password, which CheckUserPassword then refuses. With changeLogin set
    ''' outside signing mode, LoginType becomes Login.
    ''' </summary>
    Private Sub UserSelected(uName As String, Optional changeLogin As Boolean = False)
        Try
            Me.UserName = uName
            ' Reset all buttons
            ResetLogin()
            ' Check user details
            Dim userRepository = Data.SysData.UofW.UserRepository
            If Not userRepository.ContainsUserName(Me.UserName) Then
                Me.mLoginUser = Nothing
                SetButton_Password(True, True)
                UpdateMainFuncButs()
                Exit Sub
            End If
            Me.mLoginUser = Data.SysData.UofW.UserRepository.GetSingleByUserName(Me.UserName)
            Dim tempStatus As EnumUserStatus
            ' The stored status is converted through its name, so LoginStatus receives the
            ' EnumUserStatus member with the same name.
            [Enum].TryParse(Of EnumUserStatus)(mLoginUser.Status.ToString(), tempStatus)
            Me.LoginStatus = tempStatus
            'Get Valid Status
            If Me.LoginStatus = EnumUserStatus.NewUserTmpPassword Then
                Exit Sub
            ElseIf Me.LoginStatus = EnumUserStatus.Archived Then
                Exit Sub
            ElseIf Me.LoginStatus = EnumUserStatus.Expired Then
                ShowErrorMessage("Account Expired||The User Account '" & Me.mLoginUser.Username & "' has expired." & vbCrLf & vbCrLf & "Please advise your system Administrator to re-activate this account.")
                Exit Sub
            ElseIf Me.LoginStatus = EnumUserStatus.Suspended Then
                ' A suspended admin is let back in once 15 minutes have passed since
                ' LastLoginDate, which CheckUserPassword sets when it suspends an admin; the
                ' interval value 8 is DateInterval.Minute. For example, a suspension at 10:00 and
                ' a try at 10:20 give 20, which is not below 15. The loaded record then becomes
                ' ActiveUser, or NewUserNoTmpPassword when it has no stored password.
                If UserModel.IsAdmin(Me.mLoginUser.AccessLevelID) Then
                    Dim days As Integer = 8  ' DateInterval.Minute
                    Dim logging As DateTime = New DateTime(Me.mLoginUser.LastLoginDate).ToLocalTime()
                    Dim daysd As Integer = DateDiff(CType(days, DateInterval), CDate(logging.ToString()), Now)
                    If Not (daysd < 15) Then
                        If Me.mLoginUser.Password = "" Then
                            ' Reset password so user can logon
                            Me.mLoginUser.Status = EnumUserStatus.NewUserNoTmpPassword
                            Me.LoginStatus = EnumUserStatus.NewUserNoTmpPassword
                        Else
                            Me.mLoginUser.Status = EnumUserStatus.ActiveUser
                            Me.LoginStatus = EnumUserStatus.ActiveUser
                        End If
                    Else
                        ShowErrorMessage("Account Suspended||The User Account '" & Me.mLoginUser.Username & "' is temporarily suspended." & vbCrLf & vbCrLf & "Please try again later.")
                        Exit Sub
                    End If
                End If

            End If

            If changeLogin And Me.LoginType <> EnumLoginType.ElectronicSignature Then
                Me.LoginType = EnumLoginType.Login
            End If

            ' An active real user gets the startup layout unless the dialog is signing or
            ' unlocking, where the current layout is kept; the password is then prompted.
            If Me.LoginStatus = EnumUserStatus.ActiveUser And Me.UserName <> "DefaultUser" Then
                If Me.LoginType <> EnumLoginType.ElectronicSignature AndAlso
                Me.LoginType <> EnumLoginType.UnLockInterface Then Me.ShowStartupLogin()
                SetButton_Password(True, True)
                Me.UpdateMainFuncButs()
            ElseIf Me.LoginStatus = EnumUserStatus.NewUserNoTmpPassword Then
                If Me.LoginType <> EnumLoginType.UnLockInterface AndAlso
                Me.LoginType <> EnumLoginType.ElectronicSignature Then
                    If Me.mLoginUser.TemporaryPassword <> "" Then
                        Dim msg As String = ("Welcome " & mLoginUser.Username & vbCrLf & _
                        "To activate your account enter your temporary password, then enter and confirm your new password.")
                        Show_NewUserTemp(msg.ToString())
                    Else
                        'No Temp password
                        Dim msg As String = ("Welcome " & mLoginUser.Username & vbCrLf & _
                            "To activate your account enter and confirm your new password.")
                        Show_NewUser(msg)
                    End If
                Else
                    ShowErrorMessage("Error||The User Account '" & Me.mLoginUser.Username & "' has not been activated, please select another username.")
                    Me.SetButton_User(True, False)
                    Me.butUserEntry.AuxText = ""
                End If

            ElseIf Me.mLoginUser.Password <> "" Then

                ' Remaining statuses with a stored password: suspended accounts get an error. A
                ' ResetPassword account goes to the temporary-password flow when it has a
                ' temporary password and to the current-password flow when it has none.
                If Me.LoginStatus = EnumUserStatus.Suspended Then
                    ShowErrorMessage("Account Suspended||User '" & Me.mLoginUser.Username & "' has been Suspended. Please advise your system Administrator to re-activate this account.")
                    SetButton_User(True, True)
                End If

                If Me.mLoginUser.Status = EnumUserStatus.ResetPassword Then

                    If Me.mLoginUser.TemporaryPassword <> "" Then
                        Dim msg As String = ("Welcome " & mLoginUser.Username & vbCrLf & _
                        "Your password has been reset. To re-activate your account enter your temporary password, then enter and confirm your new password.")
                        Show_ResetPasswordWithTempPassword(msg.ToString())
                    Else
                        Me.LoginStatus = EnumUserStatus.ResetPassword
                        Dim msg As String = ("Your password has been reset." & vbCrLf & _
                        "Enter your current password, then enter and confirm your new password.")
                        Me.Show_ResetPassword(msg)
                    End If

                End If
                Exit Sub
            End If
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' OK on the error overlay hides it, restores the action strip and unlocks the entry buttons.
    ''' When attempts are used up or the status is Suspended, Archived or Expired, the dialog
    ''' closes. In unlock mode running out of attempts locks the interface again instead.
    ''' </summary>
    Public Sub ButExit_Click(sender As Object, e As EventArgs)
        Me.pnlErr.Visible = False
        Me.pnlMainFunc.Visible = True
        lockButtons(False)
        If Not IsNothing(Me.mLoginUser) Then
            If Me.mLoginUser.LoginAttempts >= Me.MaxUserAttempts Or _
                    Me.LoginStatus = EnumUserStatus.Suspended Or _
                    Me.LoginStatus = EnumUserStatus.Archived Or _
                    Me.LoginStatus = EnumUserStatus.Expired Then

                ' This parses as (LoginType = UnLockInterface) = False, which is True in every
                ' mode except unlock.
                If Me.LoginType = EnumLoginType.UnLockInterface = False Then
                    Me.Close()
                    Me.Dispose()
                    Exit Sub
                ElseIf Me.mLoginUser.LoginAttempts >= Me.MaxUserAttempts And Me.LoginType = EnumLoginType.UnLockInterface Then
                    If IsNothing(GlobalForms.guiLock) Then
                        GlobalForms.guiLock = New GUILock
                    End If
                    GlobalForms.guiLock.LockSystem(False, False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Two looks for a list button. Highlighted, it shows an orange prompt in AuxText (Enter plus
    ''' the label, unless a full prompt is given) with empty Text. Plain, it shows the label in Text
    ''' and clears AuxText, so callers that show a chosen name or a masked password set it after
    ''' this call.
    ''' </summary>
    Private Sub HighlightButton(but As but_ListButton, boolEnabled As Boolean, withHighlight As Boolean, _
                                Optional txt As String = "", Optional AuxTxt As String = "")
        Try
            If withHighlight Then
                With but
                    .Text = ""
                    If AuxTxt = "" Then
                        .AuxText = "Enter " & txt
                    Else
                        .AuxText = AuxTxt
                    End If
                    .ForeColor = Skin.Orange
                    .AuxForeColor = Skin.Orange
                End With
            Else
                With but
                    .Text = txt
                    .AuxText = ""
                    .AuxForeColor = Color.White
                End With
            End If
            but.Enabled = boolEnabled
            but.Visible = True
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Prompts for or labels the username entry and always shows it with its arrow; the plain form
    ''' clears the shown name, so callers write the name back afterwards.
    ''' </summary>
    Private Sub SetButton_User(boolEnabled As Boolean, Optional withHighLight As Boolean = False)
        Try
            If withHighLight Then
                HighlightButton(butUserEntry, boolEnabled, withHighLight, "", "Enter User Name")
            ElseIf withHighLight = False Or Me.UserName > "" Then
                HighlightButton(butUserEntry, boolEnabled, withHighLight, "User Name")
            End If
            Me.butUserEntry.Enabled = boolEnabled
            Me.butListDown.Visible = True
            Me.butUserEntry.Visible = True
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Highlighting is skipped while a password is held, so its masked dots stay. The field goes
    ''' under the message panel when one is shown and under the username otherwise, so ShowMsg must
    ''' run first if a message is to push it down.
    ''' </summary>
    Private Sub SetButton_Password(boolEnabled As Boolean, Optional withHighLight As Boolean = False)
        Try
            Select Case withHighLight
                Case False
                    HighlightButton(butPassWord, boolEnabled, withHighLight, "Password")
                Case True
                    If Me.PassWord = "" Then
                        HighlightButton(butPassWord, boolEnabled, withHighLight, "", "Enter Password")
                    End If
            End Select

            ' Set position based on pnlmsg position
            If Me.pnlMsg.Visible Then
                Me.butPassWord.Top = Me.pnlMsg.Top + Me.pnlMsg.Height + sn(10)
            Else
                Me.butPassWord.Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
            End If

            Me.butPassWord.Enabled = boolEnabled
            Me.butPassWord.Visible = True
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same as SetButton_Password, with the Current Password label and prompt.
    ''' </summary>
    Private Sub SetButton_CurrPassword(boolEnabled As Boolean, Optional withHighLight As Boolean = False)
        Try
            Select Case withHighLight
                Case False
                    HighlightButton(butPassWord, boolEnabled, withHighLight, "Current Password")
                Case True
                    If Me.PassWord = "" Then
                        HighlightButton(butPassWord, boolEnabled, withHighLight, "", "Enter Current Password")
                    End If
            End Select
            ' Set position based on pnlmsg position
            If Me.pnlMsg.Visible Then
                Me.butPassWord.Top = Me.pnlMsg.Top + Me.pnlMsg.Height + sn(10)
            Else
                Me.butPassWord.Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
            End If
            Me.butPassWord.Enabled = boolEnabled
            Me.butPassWord.Visible = True
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same as SetButton_Password, with the Temporary Password label and prompt used in the reset
    ''' and activation flows.
    ''' </summary>
    Private Sub SetButton_TempPassword(boolEnabled As Boolean, Optional withHighLight As Boolean = False)
        Try
            Select Case withHighLight
                Case False
                    HighlightButton(butPassWord, boolEnabled, withHighLight, "Temporary Password")
                Case True
                    If Me.PassWord = "" Then
                        HighlightButton(butPassWord, boolEnabled, withHighLight, "", "Enter Temporary Password")
                    End If
            End Select
            ' Set position based on pnlmsg position
            If Me.pnlMsg.Visible Then
                Me.butPassWord.Top = Me.pnlMsg.Top + Me.pnlMsg.Height + sn(10)
            Else
                Me.butPassWord.Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
            End If
            Me.butPassWord.Enabled = boolEnabled
            Me.butPassWord.Visible = True
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Places the new-password field under the first password field when that field is shown or in
    ''' change mode, else under the message, else under the username. SetButton_ConfirmPassword
    ''' places itself under this field, so this routine must run first.
    ''' </summary>
    Private Sub SetButton_NewPassword(boolEnabled As Boolean, Optional withHighLight As Boolean = False)
        Try
            Select Case withHighLight
                Case False
                    HighlightButton(ButPassword_New, boolEnabled, withHighLight, "New Password")
                Case True
                    If Me.PassWord_new = "" Then
                        HighlightButton(ButPassword_New, boolEnabled, withHighLight, "", "Enter New Password")
                    End If
            End Select
            If Me.butPassWord.Visible Or Me.LoginType = EnumLoginType.ChangePassword Then
                ' Set position based on password position    ' If 'Change' password
                Me.ButPassword_New.Top = Me.butPassWord.Top + Me.butPassWord.Height + sn(10)
            ElseIf Me.pnlMsg.Visible Then
                ' If user requires activation/password change
                Me.ButPassword_New.Top = Me.pnlMsg.Top + Me.pnlMsg.Height + sn(10)
            Else
                ' Set position based on username position
                Me.ButPassword_New.Top = Me.butUserEntry.Top + Me.butUserEntry.Height + sn(10)
            End If
            Me.ButPassword_New.Enabled = boolEnabled
            Me.ButPassword_New.Visible = True
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Always placed under the new-password field, whatever else is visible; highlighting is
    ''' skipped while a confirmation is held so its dots remain.
    ''' </summary>
    Private Sub SetButton_ConfirmPassword(boolEnabled As Boolean, Optional withHighLight As Boolean = False)
        Try
            Select Case withHighLight
                Case False
                    HighlightButton(ButPassword_Confirm, boolEnabled, withHighLight, "Confirmed Password")
                Case True

                    If Me.PassWord_confirm = "" Then
                        HighlightButton(ButPassword_Confirm, boolEnabled, withHighLight, "", "Re-enter Password")
                    End If
            End Select
            ' Set position based on Newpassword position 
            Me.ButPassword_Confirm.Top = Me.ButPassword_New.Top + Me.ButPassword_New.Height + sn(10)
            Me.ButPassword_Confirm.Enabled = boolEnabled
            Me.ButPassword_Confirm.Visible = True
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Enables the action button in slot 2 when the fields the mode needs are filled. A change or a
    ''' temporary reset needs all three passwords; new users and plain resets need the new pair;
    ''' signing needs username and password; default-user mode needs the DefaultUser name. Unlock
    ''' and details modes leave the button as drawn, and any exception is logged.
    ''' </summary>
    Private Sub UpdateMainFuncButs()
        Try
            Select Case LoginType
                Case EnumLoginType.Login
                    Select Case LoginStatus
                        Case EnumUserStatus.ActiveUser
                            If Me.LoginType = EnumLoginType.StartupLogin Then
                                If Me.UserName <> "" Then
                                    Me.butMainFunc(2).Enabled = True
                                Else
                                    Me.butMainFunc(2).Enabled = False
                                End If
                            End If

                        Case EnumUserStatus.NewUserNoTmpPassword,
                            EnumUserStatus.ResetPassword
                            If Me.UserName <> "" And Me.PassWord_new <> "" And Me.PassWord_confirm <> "" Then
                                Me.butMainFunc(2).Enabled = True
                            Else
                                Me.butMainFunc(2).Enabled = False
                            End If
                        Case EnumUserStatus.ResetPasswordWithTmpPassword,
                             EnumUserStatus.ResetPasswordForce
                            If Me.UserName <> "" And Me.PassWord <> "" And Me.PassWord_new <> "" And Me.PassWord_confirm <> "" Then
                                Me.butMainFunc(2).Enabled = True
                            Else
                                Me.butMainFunc(2).Enabled = False
                            End If
                    End Select
                Case EnumLoginType.UnLockInterface

                Case EnumLoginType.ShowLoginDetails

                Case EnumLoginType.ChangePassword
                    If Me.UserName <> "" And Me.PassWord <> "" And Me.PassWord_new <> "" And Me.PassWord_confirm <> "" Then
                        Me.butMainFunc(2).Enabled = True
                    Else
                        Me.butMainFunc(2).Enabled = False
                    End If

                Case EnumLoginType.ElectronicSignature
                    If Me.UserName <> "" And Me.PassWord <> "" Then
                        Me.butMainFunc(2).Enabled = True
                    Else
                        Me.butMainFunc(2).Enabled = False
                    End If

                Case EnumLoginType.DefaultUserLogin
                    If Me.UserName = "DefaultUser" Then
                        Me.butMainFunc(2).Enabled = True
                    Else
                        Me.butMainFunc(2).Enabled = False
                    End If

            End Select
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Shows one bullet per character in AuxText, so abc shows as three bullets and an empty string
    ''' clears it; the typed text itself is never displayed.
    ''' </summary>
    Private Sub DisplayPassword(ctrl As but_ListButton, pword As String)
        ctrl.AuxForeColor = System.Drawing.Color.White
        ctrl.AuxText = ""
        For I As Integer = 1 To Len(pword)
            ctrl.AuxText += "•"
        Next
    End Sub

    ''' <summary>
    ''' This is a local routine used in the butPassword_Click() method
    ''' </summary>
    ''' <param name="enabled"></param>
    ''' <remarks>
    ''' It is used to 'enable' or 'disable' the Electronic Signing (Predefined)Comments controls
    ''' </remarks>
    Private Sub Update_CommentsControls_State(enabled As Boolean)

        ' enable/disable Predefined comment and additional comment controls

        If (enabled) Then

            ' Show the appropriate controls
            Me.es_PredefinedComments_Button.Visible = True ' This is the button with the 'pulldown' look and 'nothing' to click on 
            ' Enable the appropriate comment controls
            Me.es_PredefinedComments_Button.Enabled = True
            Me.es_PredefinedComments_List.Visible = True
            Me.es_PredefinedComments_List.Enabled = True

            ' Show the appropriate controls
            Me.es_Comment_FakeTextBox.Visible = False
            Me.es_Comment_TextBox.Visible = True ' This is the "real" text box needed to enter 'Additional comments'
            ' Enable the appropriate comment controls
            Me.es_Comment_TextBox.Enabled = True
            Me.es_Comment_TextBox.BackColor = Skin.List.Button
            Me.es_Comment_TextBox.ForeColor = Color.Orange

        Else

            ' Show the appropriate controls
            Me.es_PredefinedComments_Button.Visible = False
            Me.es_PredefinedComments_Button.Enabled = False
            ' When disabled, the list stays visible but cannot be clicked, and the overlay returns
            ' over the comment box, which this branch leaves as it was.
            Me.es_PredefinedComments_List.Visible = True
            ' partially show 'es_PredefinedComments_List' to display the "faked" color
            Me.es_PredefinedComments_List.Enabled = False
            ' es_PredefinedComments_Button stays hidden

            ' Show the appropriate controls
            Me.es_Comment_FakeTextBox.Visible = True ' This is the 'fake' text box 

        End If


    End Sub

    ''' <summary>
    ''' Reads a password from the keyboard into PassWord and acts by mode. Unlock logs straight in
    ''' and closes; the change and reset flows verify the current or temporary password and then
    ''' open the new pair. Signing requires the logged-in user and then enables the comment
    ''' controls, and a normal login either saves a first password or logs in. The length limit is
    ''' 49, from the literal type text minus one.
    ''' </summary>
    Private Sub butPassword_Click(sender As but_ListButton, e As EventArgs)

        Try
            Dim passwType As String = ""
            ' Specify number of characters for password field
            Dim passwText As String() = "nvarchar(50)".Split("("c) ' split and get simple data type nvarchar(x)
            Dim charsCount As Integer = Convert.ToInt32(passwText(1).Trim(")"c) - 1)

            ' And binds tighter than Or, so the temporary prompt is used for
            ' ResetPasswordWithTmpPassword, or for NewUserNoTmpPassword when the account has a
            ' temporary password.
            If Me.LoginStatus = EnumUserStatus.ResetPasswordWithTmpPassword Or
                Me.LoginStatus = EnumUserStatus.NewUserNoTmpPassword And
                Me.mLoginUser.TemporaryPassword <> "" Then
                passwType = "Temporary Password"
            Else
                passwType = "Password"
            End If

            KB_Alpha.Display(Me.MyOwner, sender, True, "Enter " & passwType, "", KB_Enter.PWord, "Enter",
                Nothing, charsCount, False, True, ScrollBars.None, 14, 3)

            If Me.TopMost Then KB_Alpha.TopMost = True

            KB_Alpha.ShowDialog()

            ' always reset TopMost
            KB_Alpha.TopMost = False

            ' The reply is taken and Msg cleared at once, so no later dialog sees the password.
            Me.PassWord = Msg.dialogMessage

            Common.Msg.dialogMessage = ""

            ' An empty reply restores the matching prompt, unless the session is locked. When
            ' signing it also disables and clears the comment controls.
            If Me.PassWord = "" Then

                ' Only change back to password if the user is not locked.
                If Common.ActiveSession.User.IsLocked Then
                    Exit Sub
                End If

                If Me.LoginStatus = EnumUserStatus.ResetPasswordWithTmpPassword Or
                    Me.LoginStatus = EnumUserStatus.NewUserNoTmpPassword And
                    Me.mLoginUser.TemporaryPassword <> "" Then

                    Me.SetButton_TempPassword(True, True)

                Else

                    Me.SetButton_Password(True, True)

                End If

                If Me.LoginType = EnumLoginType.ElectronicSignature Then

                    Me.Update_CommentsControls_State(False)

                    Me.es_Comment_TextBox.Text = ""
                    If Not Me.es_DisablePredefinedCommentSelection Then
                        Me.es_PredefinedComments_List.AuxText = ""
                    End If
                End If


            Else


                ' Unlock Interface only, do not change user, 
                ' The Password changed and the screen should be unlocked
                If Me.LoginType = EnumLoginType.UnLockInterface Then

                    ' Unlocking logs the chosen user in again, and DoSysLogin keeps the session's
                    ' LoginTime when the name is unchanged. After a valid password the dialog
                    ' closes, and IsLocked is cleared here when DoSysLogin succeeds.
                    Dim user_to_unlock As DbUser = SysData.UofW.UserRepository.GetSingle(Me.UserName)

                    If Me.CheckUserPassword(Me.PassWord) Then
                        If DoSysLogin(Me.UserName, Me.PassWord) = True Then
                            ' If we are unlocking the system then we need to reset the user lock status.
                            Common.ActiveSession.User.IsLocked = False
                        End If

                        Me.Close()
                        Me.Dispose()
                    End If

                ElseIf Me.LoginType = EnumLoginType.ChangePassword Then

                    If Me.CheckUserPassword(Me.PassWord) Then
                        Me.SetButton_CurrPassword(False)
                        Me.DisplayPassword(Me.butPassWord, Me.PassWord)
                        Me.SetButton_NewPassword(True, True)
                        Me.UpdateMainFuncButs()
                        Me.SetButton_ConfirmPassword(True)
                    Else
                        Me.DisplayPassword(Me.butPassWord, "")
                        Me.PassWord = ""
                        Me.SetButton_CurrPassword(True, True)
                    End If

                ElseIf Me.LoginType = EnumLoginType.ElectronicSignature Then

                    ' If we are unlocking the system then we cannot change who has logged in.
                    If Common.ActiveSession.User.IsLocked Then
                        Exit Sub
                    End If

                    Me.SetButton_Password(True, False)

                    ' And evaluates both sides, so the password is checked, and a failure counted,
                    ' even when the user is not the logged-in one. After a valid login, Sign is
                    ' enabled only once a reason and a comment are present as well.
                    Dim userMatch As Boolean = Editor_Users.IsLoggedInUser(Me.mLoginUser.Username)
                    Dim bValidLogin As Boolean = Me.CheckUserPassword(Me.PassWord) And userMatch

                    If Not bValidLogin Then
                        If Not userMatch Then
                            ' the current user MUST be signed in, when electronic signing!
                            Me.ShowErrorMessage("ERROR||Only the currently logged in user can sign")
                        End If

                        Exit Sub
                    End If

                    Me.Update_CommentsControls_State(bValidLogin)

                    If bValidLogin And Me.es_PredefinedComments_List.AuxText <> "" And Me.es_Comment_TextBox.Text <> "" Then
                        Me.butMainFunc(2).Enabled = True
                    Else
                        Me.butMainFunc(2).Enabled = False
                    End If

                Else


                    ' An active account with no stored password takes the typed value as its first
                    ' password. The value is hashed with the user name and saved, and the user is
                    ' logged in unless this is the name kept in PrevUserName.
                    If Me.LoginStatus = EnumUserStatus.ActiveUser And Me.mLoginUser.GetPassword = "" And
                        Me.mLoginUser.Username <> "DefaultUser" Then
                        Me.SetButton_NewPassword(True, False)
                        ' save password
                        Dim usrAccount As DbUser = GetUserAccount(Me.mLoginUser.Username)
                        usrAccount.Password = PasswordManager.Instance.GeneratePasswordHash(Me.PassWord, Me.mLoginUser.Username)


                        Data.SysData.UofW.UserRepository.SaveChanges()
                        If Me.PrevUserName <> Me.mLoginUser.Username Then
                            DoSysLogin(Me.UserName, Me.PassWord)
                            Me.Close()
                            Me.Dispose()
                        End If

                    ElseIf Me.LoginStatus = EnumUserStatus.ActiveUser Then

                        If Me.CheckUserPassword(Me.PassWord) Then
                            DoSysLogin(Me.UserName, Me.PassWord)
                            Me.Close()
                            Me.Dispose()
                        Else
                            ' A failed check has already shown its error inside CheckUserPassword;
                            ' the suspended layout follows only when the stored attempt count
                            ' equals the limit.
                            If Me.mLoginUser.LoginAttempts = Me.MaxUserAttempts Then
                                Me.Show_Suspended("Please advise your system Administrator to re-activate this User Account.")
                            End If
                        End If

                    ElseIf Me.LoginStatus = EnumUserStatus.ResetPassword Then

                        If Me.CheckUserPassword(Me.PassWord) Then
                            Me.SetButton_CurrPassword(False)
                            Me.DisplayPassword(Me.butPassWord, Me.PassWord)
                            Me.SetButton_NewPassword(True, True)
                            Me.UpdateMainFuncButs()
                            Me.SetButton_ConfirmPassword(True)
                        Else
                            ' A wrong current or temporary password reloads the account through
                            ' UserSelected before the prompt is restored, which also resets the
                            ' other password fields.
                            Me.DisplayPassword(Me.butPassWord, "")
                            Me.UserSelected(Me.UserName)
                            Me.PassWord = ""
                            Me.SetButton_CurrPassword(True, True)
                        End If

                    ElseIf Me.LoginStatus = EnumUserStatus.NewUserNoTmpPassword And
                            Me.mLoginUser.TemporaryPassword = "" Then
                        Me.SetButton_NewPassword(True)

                    ElseIf Me.LoginStatus = EnumUserStatus.ResetPasswordWithTmpPassword Or
                            Me.LoginStatus = EnumUserStatus.NewUserNoTmpPassword And
                            Me.mLoginUser.TemporaryPassword <> "" Then

                        If Me.CheckUserPassword(Me.PassWord, True) Then
                            Me.SetButton_TempPassword(False, False)
                            Me.DisplayPassword(Me.butPassWord, Me.PassWord)
                            Me.SetButton_NewPassword(True, True)
                            Me.UpdateMainFuncButs()
                            Me.SetButton_ConfirmPassword(True)
                        Else
                            Me.DisplayPassword(Me.butPassWord, "")
                            Me.UserSelected(Me.UserName)
                            Me.PassWord = ""
                            Me.SetButton_TempPassword(True, True)
                        End If

                    ElseIf Me.LoginStatus = EnumUserStatus.Expired Then
                        Me.Show_Expired("User Account has Expired. Please advise your system Administrator to re-activate this User Account.")

                    ElseIf Me.LoginStatus = EnumUserStatus.ActiveTemporary Or
                    Me.LoginStatus = EnumUserStatus.Suspended Then
                        ShowErrorMessage("Account Suspended||This User Account has been Suspended." & vbCrLf & vbCrLf & "Please contact your system Administrator regarding this User Account.")
                    End If

                End If

            End If

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' An empty keyboard reply leaves the previous new password as it was; otherwise the new value
    ''' is masked and the confirm field is prompted. The limit is 49 characters.
    ''' </summary>
    Private Sub butPasswordNew_Click(sender As but_ListButton, e As EventArgs)

        Try

            Dim charsCount As Integer = Convert.ToInt32("nvarchar(50)".Split("("c)(1).Trim(")"c) - 1)

            KB_Alpha.Display(Me.MyOwner, sender, True, "Enter New Password", "", KB_Enter.PWord, "Enter",
                Nothing, charsCount, False, True, ScrollBars.None, 14, 3)
            KB_Alpha.ShowDialog()

            If String.IsNullOrEmpty(Msg.dialogMessage) Then Exit Sub

            Me.PassWord_new = Msg.dialogMessage
            Me.SetButton_NewPassword(True)
            Me.DisplayPassword(Me.ButPassword_New, Me.PassWord_new)
            Me.SetButton_ConfirmPassword(True, True)
            Me.UpdateMainFuncButs()

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for the confirmation; the two entries are compared only when the action button
    ''' is pressed.
    ''' </summary>
    Private Sub butPasswordConfirm_Click(sender As but_ListButton, e As EventArgs)
        Try
            Dim charsCount As Integer = Convert.ToInt32("nvarchar(50)".Split("("c)(1).Trim(")"c) - 1)
            KB_Alpha.Display(Me.MyOwner, sender, True, "Re-enter New Password", "", KB_Enter.PWord, "Enter",
                Nothing, charsCount, False, True, ScrollBars.None, 14, 3)
            KB_Alpha.ShowDialog()
            If String.IsNullOrEmpty(Msg.dialogMessage) Then Exit Sub

            Me.PassWord_confirm = Msg.dialogMessage
            ' This is the last entry item so it returns to green confirmed 
            Me.SetButton_ConfirmPassword(True)
            DisplayPassword(Me.ButPassword_Confirm, Me.PassWord_confirm)
            Me.UpdateMainFuncButs()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
    End Sub

#End Region

#Region "Database subroutines & Functions"

    ''' <summary>
    ''' Logs a user in without the dialog, for callers that already have the name and password. It
    ''' returns True only when the name exists, the status is not NewUserTmpPassword and DoSysLogin
    ''' succeeds; on failure mLoginUser is cleared again.
    ''' </summary>
    Public Function LoginUser(username As String, password As String, Optional external As Boolean = False) As Boolean
        Try
            Dim userRepository = Data.SysData.UofW.UserRepository
            If userRepository.ContainsUserName(username) Then
                Me.mLoginUser = New DbUser
                Me.mLoginUser = userRepository.GetSingleByUserName(username)
                If Not Me.mLoginUser.Status = EnumUserStatus.NewUserTmpPassword Then

                    ' Do Login  
                    If DoSysLogin(username, password) = False Then
                        ' Failed Login
                        Me.mLoginUser = Nothing
                        Return False
                    Else
                        Return True
                    End If
                End If
            End If
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the account for the name, or Nothing when the repository does not contain it.
    ''' </summary>
    Private Function GetUserAccount(userName As String) As DbUser
        Dim userRepository = Data.SysData.UofW.UserRepository
        Dim userAccount As DbUser = Nothing
        If Not userRepository.Contains(userName) Then
            Return Nothing
        Else
            userAccount = userRepository.GetSingle(userName)
            Return userAccount
        End If
    End Function

    ''' <summary>
    ''' Checks a password against mLoginUser and handles the account state. An empty password
    ''' returns False without counting an attempt. The method refreshes LoginStatus from the record
    ''' and masks the password in butPassWord. A correct normal password can still fail for expiry
    ''' or suspension, a correct temporary password always passes, and a wrong one counts an attempt
    ''' and may suspend the account.
    ''' </summary>
    Private Function CheckUserPassword(password As String, Optional usingTempPassword As Boolean = False) As Boolean
        If password = "" Then
            Return False
        End If
        Try
            Dim userRepository = Data.SysData.UofW.UserRepository
            Me.DisplayPassword(Me.butPassWord, password)
            Dim passwordOK As Object = False
            If IsNothing(Me.mLoginUser) Then
                passwordOK = False
            Else
                Dim tempStatus As EnumUserStatus
                [Enum].TryParse(Of EnumUserStatus)(Me.mLoginUser.Status.ToString(), tempStatus)
                Me.LoginStatus = tempStatus
                If Not usingTempPassword Then
                    passwordOK = Me.mLoginUser.IsPasswordMatch(password)
                Else
                    passwordOK = Me.mLoginUser.IsTempPasswordMatch(password)
                End If
            End If

            If CBool(passwordOK) Then
                ' Password OK
                If Not usingTempPassword Then
                    ' check for expiration date
                    If Me.mLoginUser.ExpiryDate < Now.Date.Date.ToUniversalTime().Ticks Or LoginStatus = EnumUserStatus.Expired Then
                        ' An expiry before the start of today, compared as UTC ticks, or an
                        ' Expired status marks and saves the account as Expired and returns False.
                        ShowErrorMessage("Warning||User account is expired." & vbCrLf & "Contact a system administrator")
                        Me.mLoginUser.Status = EnumUserStatus.Expired
                        LoginStatus = EnumUserStatus.Expired
                        DrawMainFuncButs()
                        UpdateMainFuncButs()
                        userRepository.SaveChanges()
                        DebugHelper.WriteDebugInfo("Status for " & Me.mLoginUser.Username & " changed to expired")
                        Return False
                    ElseIf LoginStatus = EnumUserStatus.Suspended Then
                        pnlMsg.Visible = True
                        SetButton_Password(False)
                        ShowErrorMessage("Warning||User account has been temporarily suspended." & vbCrLf & "Contact a system administrator")
                        DrawMainFuncButs()
                        UpdateMainFuncButs()
                        Return False
                    Else
                        Return True
                    End If
                Else
                    ' Temp password is valid
                    Return True
                End If
            Else
                ' Failure path. With a limit of 3, the first miss makes the count 1 and shows 2
                ' attempts remaining, and the second shows 1 attempt remaining. The third miss
                ' reaches 3, suspends the account, resets the count to 0 and saves. Below the
                ' limit the count changes only on the loaded record, because SaveChanges runs on
                ' suspension.
                UpdateMainFuncButs()
                ' Increase login attempts count
                Me.mLoginUser.LoginAttempts += 1
                If Me.mLoginUser.LoginAttempts >= Me.MaxUserAttempts And
                            Me.mLoginUser.Status <> EnumUserStatus.Suspended Then
                    ' Set status to suspended
                    Me.mLoginUser.Status = EnumUserStatus.Suspended
                    Me.LoginStatus = EnumUserStatus.Suspended
                    ' Admins get a timed suspension: LastLoginDate is set to now, and UserSelected
                    ' lifts the suspension after 15 minutes.
                    If UserModel.IsAdmin(Me.mLoginUser.AccessLevelID) Then
                        Me.mLoginUser.LastLoginDate = Now.ToUniversalTime().Ticks
                        ShowErrorMessage("Warning||Maximum password attempts has been exceeded." & vbCrLf & vbCrLf & "Please try again in 15 minutes")
                    Else
                        ShowErrorMessage("Warning||Maximum password attempts has been exceeded. This account has been suspended." & vbCrLf & vbCrLf & "Contact a system administrator")
                    End If
                    Me.mLoginUser.LoginAttempts = 0
                    userRepository.SaveChanges()
                    DebugHelper.WriteDebugInfo("Status for " & Me.mLoginUser.Username & " changed to suspended")
                    Return False
                End If
                ' Reset password box 
                ResetLogin()
                Dim attemptsLeft As Integer = Me.MaxUserAttempts - Me.mLoginUser.LoginAttempts
                If attemptsLeft > 1 Then
                    ShowErrorMessage("Error||The password is incorrect" + vbCrLf + vbCrLf + "(" + attemptsLeft.ToString() + " attempts remaining)")
                Else
                    ShowErrorMessage("Error||The password is incorrect" + vbCrLf + vbCrLf + "(" + attemptsLeft.ToString() + " attempt remaining)")
                End If
                Return False
            End If

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a warning when the account expires within five days or has expired, and an empty
    ''' string otherwise. Days left are the tick difference divided by ticks per day. For example
    ''' 3.5 days rounds to 4 in the message, because the conversion to Int16 rounds, and 0.4 days
    ''' gives the expire-today text.
    ''' </summary>
    Private Function HasUserExpired() As String
        Dim userPword As daltaRaDateTime
        userPword = New daltaRaDateTime(New DateTime(Me.mLoginUser.ExpiryDate).ToLocalTime().ToString())
        Dim dateOfHardwareClock As daltaRaDateTime = New daltaRaDateTime()
        Dim lngDays As Double
        Dim returnString As String = String.Empty
        If dateOfHardwareClock.GetTicks() < userPword.GetTicks() Then
            lngDays = (userPword.GetTicks() - dateOfHardwareClock.GetTicks()) / TimeSpan.TicksPerDay
            If lngDays < 1 And lngDays > 0 Then
                returnString = String.Format("Warning:{0}{0}User Account will expire today{0}Contact a system administrator", Environment.NewLine)
            ElseIf lngDays <= 5 Then
                returnString = String.Format("Warning:{0}{0}User Account will expire in {1} days{0}Contact a system administrator", Environment.NewLine, CType(lngDays, Int16))
            End If
        Else
            returnString = String.Format("Warning:{0}{0}User Account has expired{0}Contact a system administrator", Environment.NewLine)
        End If
        Return returnString
    End Function

    ''' <summary>
    ''' Stops the auto-lock timer before ending the session, creating the shared GUILock first if
    ''' needed.
    ''' </summary>
    Private Sub DoSysLogout()
        If IsNothing(GlobalForms.guiLock) Then
            GlobalForms.guiLock = New GUILock
        End If

        GlobalForms.guiLock.StopLockTimer()
        Common.ActiveSession.LogOut()
    End Sub

    ''' <summary>
    ''' Makes the session belong to mLoginUser, which must already hold this user's record. The
    ''' steps run in this order: expiry warning, session fields, permissions for the access level,
    ''' login time, next auto log-off, LastLoginDate, audit record, and then the lock timer when
    ''' auto log-off is set. The dialog's paths check the password before calling it, except for
    ''' DefaultUser.
    ''' </summary>
    Private Function DoSysLogin(userName As String, passWord As String) As Boolean
        Try
            ' Check expiration date
            Dim expiryMsg As String = HasUserExpired()
            If expiryMsg.Length > 0 Then
                Dim FD As FrmDialog = New FrmDialog
                FD.TopMost = True
                FD.DisplayMessage(expiryMsg, "OK", Nothing, "", -1, -1, False, False, False, "", Nothing, False, False, ContentAlignment.TopCenter)
                FD.ShowDialog()
                If Not IsNothing(FD) Then
                    FD.Close()
                    FD.Dispose()
                    FD = Nothing
                End If
                ' Only the expired warning blocks the login; the expire-soon warnings are shown
                ' and the login goes on.
                If expiryMsg.Contains("has expired") Then
                    Return False
                End If
            End If

            ' Get Access Level Title
            Dim accessLevel As String = ""
            Msg.dialogMessage = String.Empty
            Msg.dialogReply = DialogResult.None
            Dim newLogin As Boolean
            If Common.ActiveSession.User.Username <> userName Then
                newLogin = True
            Else
                newLogin = False
            End If
            accessLevel = ""
            If Not IsNothing(Data.SysData.UofW.UserAccessLevels) Then
                Try
                    accessLevel = Data.SysData.UofW.UserAccessLevels.GetSingleByID(mLoginUser.AccessLevelID, False).AccessLevelTitle
                Catch
                    If Common.CommonSettings.Write_To_Console Then
                        Console.WriteLine("DoSysLogin() -> SysData.UofW.UserAccessLevels : Error trying to retrieve 'AccessLevelTitle'")
                    End If
                    DebugHelper.WriteDebugError("DoSysLogin() -> SysData.UofW.UserAccessLevels : Error trying to retrieve 'AccessLevelTitle'")
                End Try
            Else
                If Common.CommonSettings.Write_To_Console Then
                    Console.WriteLine("DoSysLogin() -> SysData.UofW.UserAccessLevels = NULL")
                End If
                DebugHelper.WriteDebugError("DoSysLogin() -> SysData.UofW.UserAccessLevels = NULL")
            End If
            Common.ActiveSession.User.Username = userName
            Common.ActiveSession.User.PassWord = passWord
            Common.ActiveSession.User.FullName = Me.mLoginUser.FullName
            Common.ActiveSession.User.UserAccountID = Me.mLoginUser.FullName
            Common.ActiveSession.User.AccessLevelID = Me.mLoginUser.AccessLevelID
            Common.ActiveSession.User.AccessLevel = accessLevel
            Common.ActiveSession.User.ExpiryDate = New Date(Me.mLoginUser.ExpiryDate).ToLocalTime()
            Common.ActiveSession.User.UserStatus = Me.mLoginUser.Status
            Common.ActiveSession.User.AutoPageHelp = Me.mLoginUser.AutoPageHelp
            Common.ActiveSession.User.HelpSize = Me.mLoginUser.HelpSize
            Common.ActiveSession.User.HelpZoom = Me.mLoginUser.HelpZoom
            Common.ActiveSession.User.IsLocked = False
            Common.ActiveSession.User.TemporaryPassWord = ""

            ' Load the authorization types for the UserAccessLevel at log on
            Data.Authority.LoadPermissions(Common.ActiveSession.User.AccessLevelID)

            ' LoginTime is kept when the same user logs in again, as when unlocking, so the
            ' session length in the details view keeps counting; a new user, or a session with no
            ' time yet, starts from now.
            If newLogin Then
                Common.ActiveSession.User.LoginTime = Now
            ElseIf Common.ActiveSession.User.LoginTime = Date.MinValue Then
                Common.ActiveSession.User.LoginTime = Now
            End If

            Common.ActiveSession.User.AutoLogOffPeriod = Me.mLoginUser.AutoLogOffPeriod
            Common.ActiveSession.SetNextLogoff()

            ' Updates LastLoginDate in the DataBase
            UpdateLoginDate(Common.ActiveSession.User.Username)
            ' Write Audit Trail
            AuditTrailsModel.ReportAction("Login", "",
                                              EnumAuditEventLabel.Login_Success.ToString, Common.ActiveSession.User.Username)

            If Common.ActiveSession.User.AutoLogOffPeriod > 0 Then
                If IsNothing(GlobalForms.guiLock) Then
                    GlobalForms.guiLock = New GUILock
                End If

                ' Only accounts with an auto log-off period above zero start the lock timer.
                GlobalForms.guiLock.StartLockTimer(1000)
            End If
            Common.AppGlobals.ActiveForm_AsObject.Refresh()
        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Stores the current time in LastLoginDate as UTC ticks, by formatting it through
    ''' daltaRaDateTime and parsing it back; an unknown account is skipped.
    ''' </summary>
    Private Sub UpdateLoginDate(userName As String)
        Try
            Dim userRepository = Data.SysData.UofW.UserRepository
            If userRepository.Contains(userName) Then
                Dim userAccount As DbUser = userRepository.GetSingle(userName)
                Dim pDate As daltaRaDateTime = New daltaRaDateTime()
                userAccount.LastLoginDate = DateTime.Parse(pDate.GetStandardDateString).ToUniversalTime().Ticks
                userRepository.SaveChanges()
            End If

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Fills and opens the username drop-down below butUserEntry. In signing mode the list holds
    ''' only the first user that Editor_Users reports as logged in. Otherwise listable users are
    ''' shown, filtered by status in unlock mode. Unlisted new accounts are added so they can be
    ''' activated, except Admin and in unlock mode. The drop-down replies SELECT|name in
    ''' Msg.dialogMessage.
    ''' </summary>
    Private Sub ShowUserList(sender As but_SimpleButton, e As EventArgs)
        mTempInfo = butUserEntry.AuxText
        Try

            Dim defaultSelection As Integer = -1
            Dim listWidthPercent As Integer = Me.spacer

            Dim userRepository = Data.SysData.UofW.UserRepository
            ' Users are sorted by Username, so the list order is stable from one opening to the
            ' next.
            Dim allUsers As List(Of DbUser) = (From p As DbUser In userRepository.SelectAll() Order By p.Username).ToList()

            Me.UserList = New List(Of String)

            If LoginType = EnumLoginType.ElectronicSignature Then

                For z As Integer = 0 To allUsers.Count - 1

                    If Editor_Users.IsLoggedInUser(allUsers(z).Username) Then
                        UserList.Add(allUsers(z).Username)
                        Exit For
                    End If

                Next

            Else

                Dim I As Integer
                For I = 0 To allUsers.Count - 1

                    If allUsers(I).CanList Then
                        If LoginType = EnumLoginType.UnLockInterface Or
                                LoginType = EnumLoginType.ElectronicSignature Then ' can't select locked users to sign!
                            If (allUsers(I).Status <> EnumUserStatus.Suspended And
                            allUsers(I).Status <> EnumUserStatus.Expired And
                            allUsers(I).Status <> EnumUserStatus.Archived And
                            allUsers(I).Status <> EnumUserStatus.NewUserNoTmpPassword) Then

                                UserList.Add(allUsers(I).Username)
                            End If
                        Else
                            If allUsers(I).Status <> EnumUserStatus.Archived Then UserList.Add(allUsers(I).Username)
                        End If
                    ElseIf allUsers(I).Status = EnumUserStatus.NewUserNoTmpPassword And
                            allUsers(I).Username <> "Admin" And
                                Me.LoginType <> EnumLoginType.UnLockInterface Then
                        UserList.Add(allUsers(I).Username)
                    End If
                Next
            End If

            Me.butUserEntry.HLState = True

            Dim dropDown As DropDownList = New DropDownList()
            With dropDown
                .ListItems = UserList
                .Selection = String.Empty

                ' show select user text if nothing is selected
                If (Me.butUserEntry.Text <> "Select Username") Then .Selection = Me.butUserEntry.Text


                .VisibleButtons = 5
                .ButHeight = sn(40)
                .HeaderText = String.Empty
                .SelectType = DropDownList.SelectionType.SelectAndExit
                .ExitButtons = "Exit"
                .FuncButWidthPercent = 40
                .CanLockButtons = False
                .ExitButtonsPos = Declarations.ButtonDirection.Right
                .ExitButtonsTopGutter = sn(15)
                Common.Msg.dialogMessage = String.Empty

                ' The list is 85 percent of the entry's width and opens below it, aligned right;
                ' ShowDialog blocks until a choice or Exit.
                .LoadForm(Me, Me.butUserEntry.Width * 0.85, Me.butUserEntry, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right)

                .ShowDialog(Me)

                ' *** GET OUT OF HERE if user chooses 'Exit' button such as, right after startup login screen, 
                '     (ie, If IsOpen() = False AndAlso NOT to open last opened DB)
                If Me.LoginType = EnumLoginType.ElectronicSignature Then
                    If Common.ActiveSession.User.IsLocked Then
                        Exit Sub
                    End If
                End If

                Me.butUserEntry.HLState = False

                ' A reply that equals the current text, or that does not start with SELECT, resets
                ' the prompt. A new name goes through UserSelected with changeLogin, and AuxText
                ' is set after SetButton_User because that call clears it.
                If Common.Msg.dialogMessage <> String.Empty And Common.Msg.dialogMessage <> Me.butUserEntry.Text Then

                    Dim Method As String = GetSplit(0, Common.Msg.dialogMessage, "|").ToUpper
                    If Method = "SELECT" Then
                        If GetSplit(1, Common.Msg.dialogMessage, "|") <> Me.butUserEntry.Text Then
                            Me.SetButton_User(True, False)
                            Me.UserSelected(GetSplit(1, Common.Msg.dialogMessage, "|"), True)
                            Me.butUserEntry.AuxText = GetSplit(1, Common.Msg.dialogMessage, "|")
                        End If
                    Else
                        SetButton_User(True, True)
                    End If
                Else
                    SetButton_User(True, True)
                End If

            End With

            Common.Msg.dialogMessage = String.Empty

            Me.ButUserActive = -1

            ' enable the password button
            If Me.LoginType = EnumLoginType.Login Then
                ' In plain login mode the password field is enabled only when the shown name is
                ' one of the listed users.
                If Not Me.butUserEntry.AuxText = "Enter User Name" Then
                    If Me.UserList.Contains(Me.butUserEntry.AuxText) Then
                        Me.butPassWord.Enabled = True
                    End If
                End If
            End If

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Shared timer. In details mode it refreshes the account view on every tick and keeps running;
    ''' in any other mode it sets the password label to the italic Enter Password prompt once and
    ''' stops.
    ''' </summary>
    Private Sub Timer_Tick(sender As Object, e As EventArgs) Handles Timer.Tick
        Try
            If Me.LoginType = EnumLoginType.ShowLoginDetails Then
                ShowAccountDetails()
                Return
            End If

            Me.butPassWord.Font = eFont.Font("Arial", sn(11), FontStyle.Italic)
            Me.butPassWord.ForeColor = mColorOrange
            Me.butPassWord.Text = "Enter Password"
            Me.Timer.Enabled = False

        Catch ex As Exception
            DebugHelper.WriteDebugError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Re-enables the form that was active behind the dialog, then disposes the signing controls
    ''' and every control this form built in code.
    ''' </summary>
    Private Sub LogIn_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        If Not IsNothing(Graphics_Interpreter.Active_Form) Then
            Graphics_Interpreter.Active_Form.Enabled = True
        End If

        Me.ElectronicSignatureControls_Dispose()

        SafeDispose(Me.pnlUser)
        SafeDispose(Me.pnlUserImage)
        SafeDispose(Me.pnlBase)
        SafeDispose(Me.pnlOptionButtons)
        SafeDispose(Me.pnlLogIn)
        SafeDispose(Me.pnlDetails)
        SafeDispose(Me.pnlHeader)
        SafeDispose(Me.butUserEntry)
        SafeDispose(Me.butListDown)
        SafeDispose(Me.butPassWord)
        SafeDispose(Me.ButPassword_New)
        SafeDispose(Me.ButPassword_Confirm)
        SafeDispose(Me.ButUnLock)
        SafeDispose(Me.pnlMsg)
        SafeDispose(Me.MYMenuButs)
        SafeDispose(Me.pnlErr)
        SafeDispose(Me.ButErr)
        SafeDispose(Me.LoginDetails)
        SafeDisposeArray(Me.but_list)
        SafeDispose(Me.pnlUserFunc)
        SafeDispose(Me.pnlMainFunc)
        SafeDisposeArray(Me.butUserFunc)
        SafeDisposeArray(Me.butMainFunc)

        Me.Dispose()

    End Sub

    ''' <summary>
    ''' The handler on the arrow button is removed before the signing controls are disposed.
    ''' </summary>
    Private Sub ElectronicSignatureControls_Dispose()

        If Not IsNothing(Me.es_PredefinedComments_Button) Then RemoveHandler Me.es_PredefinedComments_Button.ButCLick, AddressOf Me.ShowElectronicSigningPredefinedReasons_Click

        SafeDispose(Me.es_Comment_FakeTextBox)
        SafeDispose(Me.es_Comment_Label)
        SafeDispose(Me.es_Comment_TextBox)
        SafeDispose(Me.es_PredefinedComments_Button)
        SafeDispose(Me.es_PredefinedComments_List)

    End Sub

    Private Sub LogIn_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Visible = True
    End Sub

#End Region

#End Region

#Region "Electronic Signing Events & subs"

#Region "Predefined reasons"
    ''' <summary>
    ''' Shows the modified 'Dropdown' list control with the list of predefined Reasons
    ''' for Electronic signing
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub ShowElectronicSigningPredefinedReasons_Click(sender As but_ListButton, e As System.Windows.Forms.MouseEventArgs)
        If Not Me.es_DisablePredefinedCommentSelection Then
            Me.ShowElectronicSigningPredefinedReasons()
        End If
    End Sub

    ''' <summary>
    ''' Same guard as the list-button overload, for a click on the arrow button.
    ''' </summary>
    Private Sub ShowElectronicSigningPredefinedReasons_Click(sender As but_SimpleButton, e As EventArgs)
        If Not Me.es_DisablePredefinedCommentSelection Then
            Me.ShowElectronicSigningPredefinedReasons()
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh drop-down each time with the fixed reasons Approval, Review and NA, shows it
    ''' under the reason list, and takes the part after the bar in the reply as the reason. The
    ''' reason goes both to the list's AuxText, which is shown, and to es_List.Selection, which the
    ''' Sign handler returns. Sign is then enabled only with a valid password, a reason and a
    ''' comment.
    ''' </summary>
    Private Sub ShowElectronicSigningPredefinedReasons()

        Me.es_List = Nothing
        Me.es_List = New DropDownList()

        If IsNothing(Me.es_PredefinedComments_StringList) Then Me.es_PredefinedComments_StringList = New List(Of String)

        Me.es_PredefinedComments_StringList.Clear()
        Me.es_PredefinedComments_StringList.Add("Approval")
        Me.es_PredefinedComments_StringList.Add("Review")
        Me.es_PredefinedComments_StringList.Add("NA")

        With Me.es_List
            .ListItems = Me.es_PredefinedComments_StringList
            .VisibleButtons = 5
            .ButHeight = sn(40)
            .HeaderText = String.Empty
            .SelectType = DropDownList.SelectionType.SelectAndExit
            .ExitButtons = "Exit"
            .FuncButWidthPercent = 40
            .CanLockButtons = False
            .ExitButtonsPos = Declarations.ButtonDirection.Right
            .ExitButtonsTopGutter = sn(15)
            Msg.dialogMessage = String.Empty

            .LoadForm(Me, Me.es_PredefinedComments_List.Width * 0.85, Me.es_PredefinedComments_List, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right)
            .ShowDialog(Me)

            ' *** GET OUT OF HERE if user chooses 'Exit' button such as, right after startup login screen, 
            '     (ie, If IsOpen() = False AndAlso NOT to open last opened DB)
            If Common.ActiveSession.User.IsLocked Then
                Exit Sub
            End If

            Me.es_PredefinedComments_List.HLState = False
            ' Only the part after the first bar in the reply is kept as the reason.
            Me.es_PredefinedComments_List.AuxText = GetSplit(1, Msg.dialogMessage, "|")
            Msg.dialogMessage = String.Empty
            Me.es_List.Selection = Me.es_PredefinedComments_List.AuxText

        End With

        ' Check if we can enable the SIGN button
        If Me.CheckUserPassword(Me.PassWord) And Me.es_PredefinedComments_List.AuxText <> "" And Me.es_Comment_TextBox.Text <> "" Then
            Me.butMainFunc(2).Enabled = True
        Else
            Me.butMainFunc(2).Enabled = False
        End If


    End Sub
#End Region

#Region "Additional comments"

    ''' <summary>
    ''' Runs on every text change, including text set from the keyboard reply; Sign needs text, a
    ''' reason and a password that still checks out.
    ''' </summary>
    Private Sub es_Comment_TextBox_TextChanged(sender As RichTextBoxEx, e As EventArgs)
        ' Check if we can enable the SIGN button
        If sender.Text.Length > 0 And Me.es_PredefinedComments_List.AuxText <> "" Then
            If Me.CheckUserPassword(Me.PassWord) Then
                Me.butMainFunc(2).Enabled = True
            Else
                Me.butMainFunc(2).Enabled = False
            End If
        Else
            Me.butMainFunc(2).Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' Edits the comment through the on-screen keyboard, starting from the current text; the title
    ''' shows the count, for example Comments [12 of 200]. Line feeds are turned into CR LF pairs
    ''' for the keyboard. An empty reply puts the previous text back, so a comment cannot be emptied
    ''' here. Nothing happens while the box is disabled, or after the keyboard while the session is
    ''' locked.
    ''' </summary>
    Private Sub es_Comment_TextBox_Click(sender As RichTextBoxEx, e As EventArgs)
        If Not Me.es_Comment_TextBox.Enabled Then Exit Sub

        Dim txt As String = Me.es_Comment_TextBox.Text
        Dim charsCount As Integer = Me.es_Comment_TextBox.Text.Length
        Common.Msg.dialogMessage = ""

        KB_Alpha.Display(Me.MyOwner, sender, False, "Comments [" & charsCount.ToString() & " of " & (LogIn.MAX_CHARS_ADDITIONAL_COMMENTS + 1).ToString() & "]", txt.Replace(vbLf, vbCrLf), KB_Enter.Prompt, "Enter",
                         New System.Drawing.Size(sn(200), sn(24)), LogIn.MAX_CHARS_ADDITIONAL_COMMENTS + 1, False, False, ScrollBars.Vertical, sn(11), sn(11))
        KB_Alpha.ShowDialog()

        If Common.ActiveSession.User.IsLocked Then
            Exit Sub
        End If


        If Common.Msg.dialogMessage > String.Empty Then
            Me.es_Comment_TextBox.Text = Common.Msg.dialogMessage
        Else
            Me.es_Comment_TextBox.Text = txt
        End If

        Me.es_Comment_TextBox.Enabled = False
        Me.es_Comment_TextBox.Enabled = True
        Me.es_Comment_TextBox.Update()


    End Sub

#End Region

#End Region

End Class
