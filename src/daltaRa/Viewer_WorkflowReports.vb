Imports daltaRa.ApplicationLayer
Imports daltaRa.Common
Imports daltaRa.PresentationLayer.Models
Imports Interfaces_VB
Imports daltaRa.Data
Imports daltaRa.BusinessLayer
Imports daltaRa.ApplicationLayer.WorkflowReports
Imports daltaRa.BusinessLayer.WorkflowReports
Imports daltaRa.ApplicationLayer.Export
Imports daltaRa.ElectronicSignatures


''' <summary>
''' Shows the event log of one workflow run. Loadform must be called before the form is shown,
''' because the Load handler reads ReportId and the report model that Loadform sets.
''' </summary>
Public Class Viewer_WorkflowReports
	Implements iFormDisplay_New

	''' <summary>
	''' Values index both MenuArray and butMenu, so slot 0 is unused. ShowSignatures and Sign take 5
	''' and 6 implicitly. DisplayPageMenu fills them only with electronic signatures on.
	''' </summary>
	Private Enum eMenuButs
		CSV = 1
		PDF = 2
		ViewWorkflow = 3
		Run = 4
		ShowSignatures
		Sign
	End Enum

	''' <summary>
	''' Stays Nothing until Loadform runs.
	''' </summary>
	Private ReportId As FileList.WorkflowRunListItem = Nothing
	Private _workflowReportModel   As WorkflowReportModel
	Private RECOVER_WORKFLOW_ON_STARTUP As Boolean
	Public SENDER_ As Object


	Dim dataGridView As New System.Windows.Forms.DataGridView

#Region "     New Form declarations for new Viewer screen"
    Private pnlHeader_new As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
	Public butMenu(8) As but_SimpleButton
	Private MenuArray(8) As String
    Dim pnlMenu As pnl_SimplePanel
#End Region

    Public Sub Loadform(ByVal sender As Object, ByVal WfRunID As FileList.WorkflowRunListItem, Optional ByVal workfowRestore As Boolean = False)

        ' Passed on to the workflow editor when View Workflow is chosen.
        RECOVER_WORKFLOW_ON_STARTUP = workfowRestore
		SENDER_ = sender

        ' The open is audited here, before the permission check in the Load handler, so an entry
        ' is written even when the user is then refused.
        AuditTrailsModel.ReportAction("Open Record", WfRunID.ToString(), EnumAuditEventLabel.Open_Record.ToString(), WfRunID)

        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        ReportId = WfRunID
        ' Starts fully transparent and hidden; the Load handler shows it and fades it in.
        Me.Opacity = 0
        Me.SendToBack()

        Header_New.SetViewerFormSize(Me)
        Me.Visible = False

        DrawHeader_New("Workflow Reports Viewer//" & "[" & WfRunID.WorkflowRunID & "]" & "   " & WfRunID.WorkflowName)
        DisplayPageMenu()

        ' Built last in Loadform, and ShowReport and the menu handlers depend on it.
        _workflowReportModel = New WorkflowReportModel( _
            New WorkflowReportsController( _
                New WorkflowReportsService), _
            New ExportController(New ExportService(False, "")))

	End Sub

    Private Sub Viewer_Reports_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Show()
        Me.Visible = True
        Transition.fade_in(Me, 4)

        ' An unauthorised user gets a message and the form is closed and disposed, so ShowReport
        ' never runs.
        If Not Authority.IsAuthorised(EnumPermission.ViewWorkflowReports) Then
            SysTools.WaitDisplay(Me, False, "", "", Nothing, Nothing, Nothing, Nothing, -1)
            Messages.DispMsg(Authority.GetNotAuthorisedMessage("view workflow reports"), "OK", Nothing)
            Me.Close()
            Me.Dispose()
        Else
            ShowReport()
        End If

    End Sub

    Private Sub ShowReport()

        Dim mainPanel As New pnl_SimplePanel
        Dim mainMargin As New pnl_SimplePanel
        Dim bindingSource As New BindingSource

        With mainPanel
            .Parent = Me
            Set_SimplePanel_New(mainPanel)
            .Top = Skin.Background.FramePos_top + sn(60)                                                                        'position the framing panel just below the header and centred
            .Left = Skin.Background.FramePos_left + sn(10)
            .Width = (Skin.Background.FrameSize_Width - sn(20))
            .Height = (Skin.Background.FrameSize_Height - sn(60) - sn(50))
            .Corners.All = sn(20)
            .BorderColor = Skin.DarkBlue
            .BorderShow = True
            .BorderWidth = sn(2)
            .ColorFillSolid = Color.White
        End With

        With mainMargin
            .Parent = mainPanel
            Set_SimplePanel_New(mainMargin)
            .Top = sn(11)
            .Left = sn(11)
            ' Insets by the offset on both sides. For example, a 1000-wide panel with an offset of
            ' 11 gives a 978-wide margin panel.
            .Width = mainPanel.Width - mainMargin.Left * 2
            .Height = mainPanel.Height - mainMargin.Top * 2
        End With

        With dataGridView

            .Parent = mainMargin
            .Dock = DockStyle.Fill
            ' Only columns from GetColumnHeaders appear. Each DataPropertyName must name a
            ' property of WorkflowReportEvent to show data.
            .AutoGenerateColumns = False
            ' The dock sets its size; auto-sized as well, Mono's grid lays out and repaints itself
            ' without end.
            .AutoSize = False
            .ReadOnly = True

            Dim col As DataGridViewColumn
            ' An empty event list gives a grid with headers and no rows.
            For Each wre As WorkflowReportEvent In _workflowReportModel.GetWorkflowReportEvents(ReportId.WorkflowRunID)
                bindingSource.Add(wre)
            Next

            .DataSource = bindingSource
            For Each columnHeader As WorkflowReportColumnHeader In _workflowReportModel.GetColumnHeaders()
                col = New DataGridViewTextBoxColumn()
                col.Name = columnHeader.Name
                col.DataPropertyName = columnHeader.DataPropertyName
                .Columns.Add(col)
            Next

            .Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
            ' Runs after the font is set so the sizes fit the final font.
            .AutoResizeColumns()
            .AutoResizeColumnHeadersHeight()
            .AutoResizeRows()

        End With
        

    End Sub

    Private Sub DrawHeader_New(ByVal header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(pnlHeader_new, header_Text)
    End Sub

    Private Sub DisplayPageMenu()

        ' Each entry is a comma-separated string ending in the permission number. The third field
        ' is kept in step with the upper-cased Case labels in PageMenu_Click_New.
        MenuArray(eMenuButs.CSV) = "1,Export to CSV ,csv,Green," & CInt(EnumPermission.ExportWorkflowReports).ToString()
        MenuArray(eMenuButs.PDF) = "1,Export to PDF ,pdf,Green," & CInt(EnumPermission.ExportWorkflowReports).ToString()
        MenuArray(eMenuButs.ViewWorkflow) = "1,View Workflow,ViewWorkflow,Blue," & CInt(EnumPermission.ViewWorkflowReports).ToString()
        ' Without the feature flag no Recover Workflow entry is added.
        If AppGlobals.ENABLE_WORKFLOW_RESTORE_FEATURE Then
            MenuArray(eMenuButs.Run) = "1,Recover Workflow,Run,Blue," & CInt(EnumPermission.AllowRunWorkflow).ToString()
        End If
        If SysData.UofW.Settings.GetSingle("Electronic_Signatures").BoolValue Then
            MenuArray(eMenuButs.ShowSignatures) = "1,Show Signatures,ShowSignatures,Blue," & CInt(EnumPermission.View_WF_Signatures).ToString()
            MenuArray(eMenuButs.Sign) = "1,Sign,Sign,Blue," & CInt(EnumPermission.Sign_WF_Reports).ToString()
        End If

        Page_Menus_New.DrawMenu_New(Me, butMenu, pnlMenu, MenuArray)
        ManageMenuButtonState()
    End Sub

	Private Sub ManageMenuButtonState()
		'DALTARA-430 ED13-244 - Eq Signature Indicators are not present on the Report View of an unsigned run.
		If SysData.UofW.Settings.GetSingle("Electronic_Signatures").BoolValue Then
			' Show Signatures is disabled only while the run has no sign events, and a successful
			' signing enables it again. With electronic signatures off, the button is left as
			' drawn.
			If SigningManager.GetFilteredSignEventsFromDatabase(ReportId.WorkflowRunID, 0, 0).Count = 0 Then
				' Guards against there being no button at this index.
				If Not IsNothing(butMenu(eMenuButs.ShowSignatures)) Then
					butMenu(eMenuButs.ShowSignatures).Enabled = False
				End If
			End If
		End If
	End Sub

    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As EventArgs) Implements iFormDisplay_New.PageMenu_Click_New
        ' Every click is audited with the button text before its action runs.
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Menu_Navigation.ToString, sender.Text)

        Select Case sender.Tag.ToString.ToUpper
            Case "CSV"
                Dim result As String = _workflowReportModel.ExportWorkflowReportToCSV(ReportId.WorkflowRunID)
                ' An empty result means no file path was returned, so no message is shown and no
                ' export is audited.
                If result.Length > 0 Then
                    ' The error text is read from a shared field on ExportService, not from the
                    ' result.
                    ShowExportResultMessage(ExportService.m_exceptionDetails, "CSV", ExportService.Get_Path_From_URL(result))
                    AuditTrailsModel.ReportAction("Export Record", ReportId.ToString, EnumAuditEventLabel.Export_Record.ToString, ReportId)
                End If
            Case "PDF"

                Dim result As String = _workflowReportModel.ExportWorkflowReportToPDF(ReportId.WorkflowRunID)
                ' The PDF error text comes from Db_To_PDF rather than ExportService.
                If result.Length > 0 Then ShowExportResultMessage(Db_To_PDF.m_exceptionDetails, "PDF", ExportService.Get_Path_From_URL(result))

            Case "VIEWWORKFLOW"
                GlobalForms.we = New Editor_Workflow
                GlobalForms.we.LoadFormWithWorkflowRunID(ReportId.WorkflowRunID, RECOVER_WORKFLOW_ON_STARTUP)
                ' The header is hidden while the modal editor is open and shown again once it
                ' closes.
                pnlHeader_new.Hide()
                GlobalForms.we.ShowDialog()
                pnlHeader_new.Show()
            Case "SHOWSIGNATURES"
                Helpers.ShowSignatures(Me, "Report", ReportId.WorkflowRunID)
            Case "SIGN"
                ' Show Signatures is enabled only when signing reports success.
                If Helpers.SignDocument(Me, "Report: " & ReportId.WorkflowRunID, ReportId.WorkflowRunID, ElectronicSignatures.ElectronicRecordType.Report, New daltaRaDateTime().GetStandardDateString(False)) Then
                    If Not IsNothing(butMenu(eMenuButs.ShowSignatures)) Then
                        butMenu(eMenuButs.ShowSignatures).Enabled = True
                    End If
                End If
            Case "RUN"
                ' The workflow as this run used it, opened in the editor's recovery view.
                GlobalForms.we = New Editor_Workflow
                GlobalForms.we.LoadFormWithWorkflowRunID(ReportId.WorkflowRunID, True)
                pnlHeader_new.Hide()
                GlobalForms.we.ShowDialog()
                pnlHeader_new.Show()
        End Select
    End Sub

    ''' <summary>
    ''' A non-empty errorString reports failure. An empty one reports success and offers to open the
    ''' file with its associated program. Any exception, such as from opening the file, is shown as
    ''' a message rather than thrown.
    ''' </summary>
    Public Sub ShowExportResultMessage(ByVal errorString As String, ByVal type As String, ByVal file As String)

        Try
            If errorString.Length > 0 Then
                Messages.ShowMsg(type & " Export Error..." & System.Environment.NewLine & System.Environment.NewLine & errorString, "OK", Me, "", False, DateTime.MinValue, "")
            Else
                Dim _result As DialogResult = Messages.ShowMsg(type & " Export Successful" & System.Environment.NewLine & System.Environment.NewLine & "Would you like to view the exported file?", "Yes|No", Me, "", False, DateTime.MinValue, "")
                If _result = Windows.Forms.DialogResult.Yes Or _result = Windows.Forms.DialogResult.Yes Then
                    System.Diagnostics.Process.Start(file)
                End If
            End If

        Catch ex As Exception
            Dim Extra_Info As String = daltaRa.Common.CommonMethods.GetExtraInfoForPathErrors(ex.Message)
            Messages.ShowMsg("Export Workflow Problem Encountered." + System.Environment.NewLine + System.Environment.NewLine + "Error: " + ex.Message + System.Environment.NewLine + IIf(Extra_Info.Length > 0, Extra_Info, ""), "OK", Me, "", False, DateTime.MinValue, "")
        End Try

    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements iFormDisplay_New.Back_Click

        ' Audits the close, clears the shared dialog message, then closes and disposes the form.
        AuditTrailsModel.ReportAction("Close Record", ReportId.ToString(), EnumAuditEventLabel.Close_Record.ToString, ReportId)

        Msg.dialogMessage = ""
        Me.Close()
        Me.Dispose()

    End Sub

End Class
