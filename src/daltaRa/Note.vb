Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Tasks.Common

''' <summary>
''' The notes of a task in the workflow editor (its Task Notes button): the note is shown, a press
''' on it opens the keyboard, and Back keeps the change in the task (TaskNote, saved with the
''' workflow).
''' </summary>
Public Class Note
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

    Private MyOwner As Form
    Private m_task As wfTaskBase
    Private m_note As String = ""

    Private pnlHeader_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

    Private BackPanel As pnl_SimplePanel
    Private pnlNote As pnl_SimplePanel

    Public Sub New()
        Me.Name = "Note"
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ControlBox = False
    End Sub

    Public Sub LoadForm(ByVal owner As Form, ByVal task As Object)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        MyOwner = owner
        m_task = task
        m_note = If(m_task.TaskNote, "")
        Me.Opacity = 0
        Header_New.SetSize_New(Me, False, True, True, True)
        Me.Visible = False
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, "Task Notes//" & m_task.Name)
    End Sub

    Private Sub Note_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Active_Form = Me
    End Sub

    Private Sub Note_Load(sender As Object, e As EventArgs) Handles Me.Load
        SetPos(Me)
        Me.Show()
        Me.BringToFront()
        Transition.fade_in(Me, 5)
        PageMenu = "Task Notes"
        Header_New.ShowPageHelp(PageMenu, False)
        DrawNote()
    End Sub

    Private Sub DrawNote()
        BackPanel = New pnl_SimplePanel
        With BackPanel
            .Parent = Me
            Set_Panel_New(BackPanel)
            .ColorFillSolid = Skin.Panels.PanelColor
            .BorderShow = False
            .Left = Skin.Background.FramePos_left + SysTools.sn(150)
            .Top = Skin.Background.FramePos_top + SysTools.sn(50)
            .Width = Skin.Background.FrameSize_Width - 2 * SysTools.sn(150) - SysTools.sn(20)
            .Height = Skin.Background.FrameSize_Height / 2
            .Font = eFont.Font("Arial", SysTools.sn(14), FontStyle.Bold)
            .ForeColor = Color.White
            .TextAlign = ContentAlignment.TopLeft
            .TextMargin = New Padding(SysTools.sn(15), SysTools.sn(8), 0, 0)
            .Text = "Notes (press to edit)"
        End With

        pnlNote = New pnl_SimplePanel
        With pnlNote
            .Parent = BackPanel
            Set_SimplePanel_New(pnlNote)
            .Left = SysTools.sn(15)
            .Top = SysTools.sn(45)
            .Width = BackPanel.Width - 2 * .Left
            .Height = BackPanel.Height - .Top - SysTools.sn(15)
            .ColorFillSolid = Skin.DarkestGray
            .ForeColor = Color.White
            .Font = eFont.Font("Arial", SysTools.sn(13), FontStyle.Regular)
            .TextAlign = ContentAlignment.TopLeft
            .TextMargin = New Padding(SysTools.sn(10))
            .Text = m_note
            .AuthTask = EnumPermission.PrepareTools
            AddHandler .ButCLick, AddressOf EditNote
        End With
    End Sub

    Private Sub EditNote(sender As pnl_SimplePanel, e As MouseEventArgs)
        KB_Alpha.Display(Me, pnlNote, False, "Task Notes", m_note, Declarations.KB_Enter.Notes, "Enter",
                         New Size(SysTools.sn(600), SysTools.sn(24)), 500, False, False, ScrollBars.Vertical, SysTools.sn(10), 5)
        KB_Alpha.ShowDialog(Me)
        ' Leaving the keyboard with Exit keeps the note as it was.
        If Msg.dialogMessage <> "" Then m_note = Msg.dialogMessage
        Msg.dialogMessage = ""
        pnlNote.Text = m_note
    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        sender.HLState = False
        If m_note <> If(m_task.TaskNote, "") Then
            AuditTrailsModel.ReportAction("Edit Record", EditWorkFlow.Name, EnumAuditEventLabel.WorkflowTaskEdit.ToString,
                                          m_task.GroupNo + 1, m_task.TaskNo + 1, m_task.Name, "Task Notes", m_task.TaskNote, m_note)
            m_task.TaskNote = m_note
            Editor_Workflow.needToSave = True
        End If
        Msg.dialogMessage = ""
        Me.Close()
        Me.Dispose()
    End Sub

    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
    End Sub

End Class
