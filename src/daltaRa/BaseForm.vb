Imports daltaRa.Common.Interfaces_C

''' <summary>
''' The program's main window: the full-screen background every page is shown over, with the
''' header that stays while pages change (the logo, the offline notice, and at the right the comms
''' panel and the Options, Battery, User and Help buttons). The pages draw their own, see-through
''' header buttons over these (Header_New.DrawPageHeader_New_3). It opens the main menu (Main),
''' and closing it ends the program. The sampler reaches it as its connection screen.
''' </summary>
Public Class BaseForm
    Inherits System.Windows.Forms.Form
    Implements iShowConnect

    Public but_help_new As New but_IndentedRound
    Public but_user_new As New but_IndentedRound
    Public but_bat_new As New but_IndentedRound
    Public but_settings_new As New but_IndentedRound
    Public but_comms_new As New but_IndentedRound
    Public pnl_comms_new As New pnl_SimplePanel
    Public BatteryMeter_new As New Battery_Meter
    Public logo As New pnl_SimplePanel
    Public offline As New pnl_SimplePanel

    Public Sub New()
        Me.Name = "BaseForm"
        Me.Text = AppGlobals.CompanyInfo.ApplicationName
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
        Me.StartPosition = FormStartPosition.Manual
        Me.BackColor = Color.White
        Me.DoubleBuffered = True
    End Sub

    Private Sub BaseForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AppGlobals.BaseForm = Me
        GlobalForms.bf = Me

        SystemSettings.UpdateCommonSettings()
        SystemSettings.SetScreenSize()
        ' The background (radial shading and the page frame) is painted on this form.
        SetSize_New(Me, False, False, False, True)
        ' A maximize is left to the window manager; with none (a bare X server) the form takes the
        ' page size SetSize_New worked out.
        If Me.Width < SystemSettings.frmPageWidth Or Me.Height < SystemSettings.frmPageHeight Then
            Me.Bounds = New Rectangle(SystemSettings.frmPageLeft, SystemSettings.frmPageTop, SystemSettings.frmPageWidth, SystemSettings.frmPageHeight)
        End If
        SystemSettings.Init()

        DrawHeader()
        Header_New.CheckConnection(pnl_comms_new)
        ' The main menu opens once this form is shown and its Load is over (SetSize_New shows the
        ' form while it maximizes it, and Mono raises Shown right there).
        Me.BeginInvoke(New MethodInvoker(AddressOf OpenMainMenu))
    End Sub

    ''' <summary>
    ''' Once the background shows, the main menu opens over it.
    ''' </summary>
    Private Sub OpenMainMenu()
        Me.Refresh()
        Main.LoadForm(Me)
        Main.Show(Me)
    End Sub

    ''' <summary>
    ''' Right to left from the edge: comms panel, Options, Battery, User (only with user accounts;
    ''' the pages leave its place out too) and Help, as the pages place their buttons; the logo at
    ''' the left with the offline notice under it.
    ''' </summary>
    Private Sub DrawHeader()
        Header_New.headerRight = Nothing
        DrawCommsPanel(Me, pnl_comms_new)
        DrawSettingsButton(Me, but_settings_new)
        DrawBatteryMeter(Me, but_bat_new, BatteryMeter_new)
        If SysData.UofW.Settings.GetSingle("User_Accounts_Access_Levels").BoolValue Then
            DrawUserButton(Me, but_user_new)
        Else
            but_user_new.Visible = False
        End If
        DrawHelpButton(Me, but_help_new)
        Header_New.headerRight = Nothing

        With logo
            .Parent = Me
            .Corners = Skin.Background.Logo.Logo_Corners
            .BackgroundImage = SetBitmap(Skin.Background.Logo.Logo_BackgroundImage, 1, 1)
            .BackgroundImageLayout = Skin.Background.Logo.Logo_BackgroundImageLayout
            .Height = Skin.Background.Logo.Logo_Height
            .Width = Skin.Background.Logo.Logo_Width
            .Left = Skin.Background.Logo.Logo_Left
            .Top = Skin.Background.Logo.Logo_Top
            .ColorFillSolid = Skin.Background.Logo.Logo_ColorFillSolid
            .BackColor = Skin.Background.Logo.Logo_BackColor
        End With

        With offline
            .Parent = Me
            Set_SimplePanel_New(offline)
            .BackColor = Color.Transparent
            .ColorFillSolid = Color.Transparent
            .BorderShow = False
            .ForeColor = Skin.Orange
            .Font = eFont.Font("Arial Narrow", sn(9.0), FontStyle.Bold)
            .TextAlign = ContentAlignment.TopLeft
            .Text = ""
            .SetBounds(logo.Left, logo.Bottom, logo.Width * 2, Math.Max(sn(14), Skin.Background.FramePos_top - logo.Bottom))
        End With
    End Sub

#Region "iShowConnect"

    Public Sub Show_Connect(reconnect As Boolean) Implements iShowConnect.Show_Connect
        Header_New.CheckConnection(pnl_comms_new)
    End Sub

    Public Sub Show_ConnectMsg(msg As String, Optional TimerTime As Integer = 5000) Implements iShowConnect.Show_ConnectMsg
        RunCommands.ShowCommsMsg(msg, TimerTime)
    End Sub

    Public Sub Show_Locked(status As Boolean) Implements iShowConnect.Show_Locked
        ' While locked only Help stays available.
        but_user_new.Enabled = Not status
        but_settings_new.Enabled = Not status
        but_bat_new.Enabled = Not status
        BatteryMeter_new.Enabled = Not status
    End Sub

#End Region

End Class
