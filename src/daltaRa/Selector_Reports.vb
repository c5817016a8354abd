Imports daltaRa.Common
Imports daltaRa.PresentationLayer.Models

''' <summary>
''' The list of the workflow run reports (System > Records > Workflow Reports): one row per run in
''' the reports database, newest first. View Report opens the chosen run in
''' Viewer_WorkflowReports. LoadForm must be called before the form is shown.
''' </summary>
Public Class Selector_Reports
    Inherits System.Windows.Forms.Form
    Implements Interfaces_VB.iFormDisplay_New

    Private Enum eMenuButs
        View = 1
    End Enum

    Private pnlHeader_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
    Public butMenu(8) As but_SimpleButton
    Private MenuArray(8) As String
    Private pnlMenu As pnl_SimplePanel

    Private dgvRuns As New MyDataGridView
    Private m_runs As New List(Of FileList.WorkflowRunListItem)

    Public Sub LoadForm(ByVal owner As Form)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        ' Hidden until the Load handler fades it in.
        Me.Opacity = 0
        Me.SendToBack()
        Header_New.SetViewerFormSize(Me)
        Me.Visible = False

        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, "Workflow Reports")

        MenuArray(eMenuButs.View) = "1,View Report,View,Blue," & CInt(EnumPermission.ViewWorkflowReports).ToString()
        Page_Menus_New.DrawMenu_New(Me, butMenu, pnlMenu, MenuArray)
    End Sub

    Private Sub Selector_Reports_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Show()
        Me.Visible = True
        Transition.fade_in(Me, 4)
        ShowRuns()
    End Sub

    Private Sub Selector_Reports_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
        Graphics_Interpreter.Active_Form = Me
    End Sub

    Private Sub ShowRuns()
        Dim mainPanel As New pnl_SimplePanel
        With mainPanel
            .Parent = Me
            Set_SimplePanel_New(mainPanel)
            .Top = Skin.Background.FramePos_top + sn(60)
            .Left = Skin.Background.FramePos_left + sn(10)
            .Width = Skin.Background.FrameSize_Width - sn(20)
            .Height = Skin.Background.FrameSize_Height - sn(60) - sn(50)
            .Corners.All = sn(20)
            .BorderColor = Skin.DarkBlue
            .BorderShow = True
            .BorderWidth = sn(2)
            .ColorFillSolid = Color.White
        End With

        ' The runs as the run screen hands one to the viewer: the stored UTC ticks shown in local
        ' time.
        For Each run As Database.DbWorkflowRun In WFData.UofW.WfRun.GetAll().OrderByDescending(Function(r) r.StartTime)
            m_runs.Add(New FileList.WorkflowRunListItem With {
                .WorkflowID = run.WorkflowID,
                .WorkflowName = run.WorkflowName,
                .WorkflowRunID = run.WorkflowRunID,
                .UserAccountID = run.UserAccountID,
                .StartTime = New DateTime(run.StartTime).ToLocalTime(),
                .EndTime = New DateTime(run.EndTime).ToLocalTime(),
                .AuditLog = run.AuditLog,
                .SearchLastModifiedDate = Now()})
        Next

        With dgvRuns
            .Parent = mainPanel
            .Top = sn(11)
            .Left = sn(11)
            .Width = mainPanel.Width - sn(22)
            .Height = mainPanel.Height - sn(22)
            .AutoGenerateColumns = False
            .ReadOnly = True
            .BackgroundColor = Color.White
            .AllowUserToAddRows = False
            .MultiSelect = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            For Each column As String() In {({"Run", "WorkflowRunID"}), ({"Workflow", "WorkflowName"}), ({"User", "UserAccountID"}),
                                             ({"Start Time", "StartTime"}), ({"End Time", "EndTime"})}
                .Columns.Add(New DataGridViewTextBoxColumn With {.Name = column(0), .DataPropertyName = column(1)})
            Next
            .DataSource = m_runs
            .Font = eFont.Font("Arial Narrow", sn(12), FontStyle.Regular)
            .AutoResizeColumns()
        End With
    End Sub

    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Menu_Navigation.ToString, sender.Text)
        If sender.Tag.ToString.ToUpper = "VIEW" AndAlso dgvRuns.CurrentRow IsNot Nothing Then
            Dim viewer As New Viewer_WorkflowReports
            viewer.Loadform(Me, m_runs(dgvRuns.CurrentRow.Index), False)
            pnlHeader_new.Hide()
            viewer.ShowDialog(Me)
            pnlHeader_new.Show()
        End If
    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        Me.Close()
        Me.Dispose()
    End Sub

End Class
