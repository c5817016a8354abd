Imports daltaRa.Common
Imports daltaRa.Common.AppGlobals
Imports daltaRa.Data

Public Class Backup
    Implements Interfaces_VB.iFormDisplay_New
    Private MyOwner As Windows.Forms.Form
    Private MyPageBase As Windows.Forms.Control
    Private pnl_Header As New pnl_SimplePanel

    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
    Public MenuArray(8) As String
    Public but_Menu(8) As but_SimpleButton
    Private pnl_Menu As pnl_SimplePanel
    Private backupForm As PresentationLayer.Views.BackupForm = Nothing

    ''' <summary>
    ''' PageMenu is set before ShowPageHelp so the help shown matches this page.
    ''' </summary>
    Private Sub Backup_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        SetPos(Me)
        Me.Show()
        Me.BringToFront()
        Transition.fade_in(Me, 5)
        PageMenu = "Backup"
        Header_New.ShowPageHelp(PageMenu, False)
        ' Mono's ShowDialog disables every open form, the backup form inside this page too.
        If backupForm IsNot Nothing Then backupForm.Enabled = True
        Me.Update()
    End Sub

    Public Sub Loadform(ByVal sender As System.Windows.Forms.Form)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        ' Kept hidden while the header and child form are built.
        Me.Visible = False
        MyOwner = sender

        Header_New.SetSize_New(Me, False, True, True, True)
        MyPageBase = Me

        Try
            DrawHeader_New("Backup and Restore Service")
            pnl_Header.Show()
            DisplayPage()

            backupForm = Nothing
            ' The result of the PREVENT_BACKUP_AND_RESTORE permission check is passed straight to
            ' the child form.
            backupForm = New PresentationLayer.Views.BackupForm(runningFromVisualStudio, Authority.IsAuthorised(EnumPermission.PREVENT_BACKUP_AND_RESTORE))
            backupForm.Parent = Me
            backupForm.Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
            ' 0.45 instead of 0.5 puts the form slightly below centre. A 1000 px page with a 400
            ' px form gives an offset of 500 - 180 = 320 rather than 300.
            backupForm.Top = ((Me.ClientSize.Height * 0.5F) - (backupForm.Height * 0.45F))
            backupForm.Left = ((Me.ClientSize.Width * 0.5F) - (backupForm.Width * 0.5F))
            backupForm.Show()

        Catch
            Me.Close()
            Me.Dispose()
            Throw
        End Try

        Me.Hide()
    End Sub

    Private Sub DisplayPage()
        Dim col As Color = Skin.Panels.PanelColor
    End Sub

    Private Sub DrawHeader_New(ByVal header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, pnl_Header, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnl_Header, header_Text)
    End Sub

    Private Enum EnumMenu
        Backup = 0
    End Enum

    Private Sub DisplayPageMenu()
        ' Entry format is "index,label,,colour,index", here "0,Backup,,Blue,0".
        MenuArray(EnumMenu.Backup) = EnumMenu.Backup & ",Backup,,Blue," & CInt(EnumMenu.Backup).ToString
        Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
    End Sub

    Private Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
    End Sub

    ''' <summary>
    ''' The child form is disposed and released here, so Loadform must run again to recreate it.
    ''' </summary>
    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click

        backupForm.Hide()
        backupForm.Close()
        backupForm.Dispose()
        backupForm = Nothing

        sender.HLState = False
        Transition.fade_out(Me, 2)
        ' Closed rather than hidden: Mono's ShowDialog gives the pages it disabled back only when
        ' the dialog closes.
        Me.Close()

    End Sub

    Private Sub Backup_Activated(sender As Object, e As System.EventArgs) Handles Me.Activated
        ' Both global active-form references are updated, so code reading either one sees this
        ' page.
        AppGlobals.ActiveForm = Me
        Active_Form = Me
    End Sub

End Class
