Imports daltaRa.PresentationLayer
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.Common

Partial Public Class Viewer_AuditTrails
    Inherits Form
    Implements iFormDisplay_New

    ''' <summary>
    ''' Applied again every time the grid's data source is replaced.
    ''' </summary>
    Private reportFont As Font = eFont.Font("Arial Narrow", sn(10), FontStyle.Regular)
    Dim DATETIME_FOTMAT As String = "dd/MM/yyyy hh:mm:ss tt"
    Dim DATE_FORMAT As String = "dd/MM/yyyy"
    Dim dtp As System.Windows.Forms.DateTimePicker = New System.Windows.Forms.DateTimePicker()
    Private select_SingleDay As but_SimpleButton = New but_SimpleButton()
    Private singleDay As Boolean = True
    Private displayAuditTrailsMessageText As pnl_SimpleText = New pnl_SimpleText


    Private dgvAuditTrails As System.Windows.Forms.DataGridView = New System.Windows.Forms.DataGridView()

    Private headerPanel As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound()
    Public but_help_new As New but_SimpleButton()
    Public but_user_new As New but_SimpleButton()
    Public but_bat_new As New but_SimpleButton()
    Public but_settings_new As New but_SimpleButton()
    Public butMenu(8) As but_SimpleButton
    Dim MenuArray(8) As String
    Dim pnlMenu As pnl_SimplePanel

    ''' <summary>
    ''' The values are positions in MenuArray and butMenu (0..8).
    ''' </summary>
    Private Enum eMenuButs
        search = 3
        clearSearch = 4
        Export = 5
    End Enum

    Sub New()
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub


    Sub Loadform(sender As Object)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.Opacity = 0
        Me.SendToBack()
        Header_New.SetViewerFormSize(Me)
        Me.Visible = False

        'Draw the header
        DrawHeader_New("Audit Trail Viewer")

        'draw the menu
        DisplayPageMenu()

        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand  'to avoid calling the procedure and freeze the GUI 
    End Sub

    Private Sub Viewer_Audits_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Show()
        Me.Visible = True
        fade_in(Me, 4)

        Dim datePanel As pnl_SimplePanel = New pnl_SimplePanel
        With datePanel
            .Parent = Me
            Set_SimplePanel_New(datePanel)
            ' Depends on DisplayPageMenu having already run in Loadform, because the height comes
            ' from the Export button. The height is that button's height minus its vertical
            ' padding.
            .Height = butMenu(eMenuButs.Export).Height - butMenu(eMenuButs.Export).Padding.Vertical
            ' A radius of half the height makes the ends fully round. For example, a height of 40
            ' gives 20.5.
            .Corners.All = .Height * 0.5 + 0.5
            .BorderColor = Skin.DarkBlue
            .BorderShow = True
            .BorderWidth = sn(1)
            .ForeColor = Skin.DarkBlue
            .Top = Skin.Background.FramePos_top + sn(10)
            .Font = eFont.Font("Calibri", sn(12), FontStyle.Regular)
            .Width = sn(320)
            .Left = sn(20)
            .TextAlign = ContentAlignment.MiddleLeft
            .Text = " Date:"
            .BringToFront()
            .AuthTask = EnumPermission.AuditTrailView
        End With

        With dtp
            .Parent = datePanel
            .Height = datePanel.Height
            .Width = sn(250)
            .Font = eFont.Font("Calibri", sn(13), FontStyle.Regular)
            .Left = datePanel.Width - .Width - sn(10)
            .Top = datePanel.Height / 2 - .Height / 2
            .Visible = True
            ' Set once at load, so future days can't be picked. A day that starts while the screen
            ' is open stays blocked until it is reopened.
            .MaxDate = System.DateTime.Now
            .DropDownAlign = LeftRightAlignment.Left
            .BringToFront()

            .CalendarFont = eFont.Font("Calibri", sn(14), FontStyle.Regular)
            .CalendarTitleBackColor = Skin.Orange
            .CalendarTitleForeColor = Color.Black
            .CalendarForeColor = Skin.DarkBlue

            ' Each date picked, in the calendar or by keyboard, reloads the grid (Mono's picker
            ' raises no CloseUp).
            AddHandler .ValueChanged, AddressOf CheckNewdate
        End With

        ' The query covers the selected day up to the start of the following day, both as
        ' day-first strings.
        ShowAuditTrail(dtp.Value.Date.ToString(DATE_FORMAT), dtp.Value.Date.AddDays(1.0).ToString(DATE_FORMAT))
        ' Display the current date range that the data grid is showing
        DisplayAuditTrailsMessage()
    End Sub

    Private Sub DisplayAuditTrailsMessage(Optional ByVal searchPhrase As String = "")
        Dim messageText As String
        If (searchPhrase IsNot "") Then
            messageText = $"Showing search results for: {searchPhrase}"
        Else
            messageText = $"Showing Audit Trails for: {Format(dtp.Value.Date, "dd/MM/yyyy")}"
        End If

        With displayAuditTrailsMessageText
            .Parent = Me
            Set_Info(displayAuditTrailsMessageText)
            .Height = Fixed_sn(30)
            .Width = Fixed_sn(500)
            .Font = eFont.Font("Calibri", Fixed_sn(12), FontStyle.Regular)
            .ForeColor = Color.Black
            .ColorFillSolid = Color.Transparent
            .Left = Fixed_sn(30)
            ' Placed at 93.5% of the page height, below the grid. For example, 800 gives 748.
            .Top = frmPageHeight * 0.935
            .Text = messageText
            .TextAlign = ContentAlignment.MiddleLeft
            .Visible = True
            .BringToFront()
        End With
    End Sub

    ' Query (from/to) and then add to the data grid
    Private Sub ShowAuditTrail(selectedStartDate As String, selectedEndDate As String)

        'build new form
        Dim dgPanel As pnl_SimplePanel = New pnl_SimplePanel
        Dim dgBorderPanel As pnl_SimplePanel = New pnl_SimplePanel

        With dgPanel
            .Parent = Me
            Set_SimplePanel_New(dgPanel)
            .Top = Skin.Background.FramePos_top + Fixed_sn(60)
            .Left = Skin.Background.FramePos_left + Fixed_sn(10)
            .Width = Skin.Background.FrameSize_Width - Fixed_sn(20)
            ' Leaves 60 above the grid for the date panel and 50 below it for the message line.
            ' For example, a frame height of 700 gives 590, in Fixed_sn units.
            .Height = Skin.Background.FrameSize_Height - Fixed_sn(60) - Fixed_sn(50)
            .Corners.All = Fixed_sn(20)
            .BorderColor = Skin.DarkBlue
            .BorderShow = True
            .BorderWidth = Fixed_sn(2)
            .ColorFillSolid = Color.White
        End With


        'create data border
        With dgBorderPanel
            .Parent = dgPanel
            Set_SimplePanel_New(dgBorderPanel)
            .Top = Fixed_sn(11)
            .Left = Fixed_sn(11)
            ' Inset by 11 on every side, so the width is dgPanel.Width - 22.
            .Width = dgPanel.Width - .Left * 2
            .Height = dgPanel.Height - .Top * 2
        End With

        Dim bindingSource1 As System.Windows.Forms.BindingSource = New System.Windows.Forms.BindingSource()
        With dgvAuditTrails
            .Parent = dgBorderPanel
            .Dock = DockStyle.Fill
            ' Only the columns from GetColumnHeaders are shown. DataPropertyName binds each one to
            ' a property of AuditEventReportObject.
            .AutoGenerateColumns = False
            ' The dock sets its size; auto-sized as well, Mono's grid lays out and repaints itself
            ' without end.
            .AutoSize = False
            .ReadOnly = True

            'populate from the DB
            Dim gridColumn As DataGridViewTextBoxColumn
            For Each auditEvent As PresentationLayer.Models.AuditEventReportObject In PresentationLayer.Models.AuditTrailsModel.GetFilteredAudits(selectedStartDate, selectedEndDate)

                bindingSource1.Add(auditEvent)

            Next
            .DataSource = bindingSource1

            ' Columns are added here only, and the grid is a field. Later reloads only swap the
            ' DataSource, so this method must run once per form or the columns repeat.
            For Each columnName As PresentationLayer.Models.AuditTrailColumnHeader In PresentationLayer.Models.AuditTrailsModel.GetColumnHeaders
                gridColumn = New DataGridViewTextBoxColumn
                gridColumn.Name = columnName.Name
                gridColumn.DataPropertyName = columnName.DataPropertyName
                dgvAuditTrails.Columns.Add(gridColumn)
            Next

            .Font = reportFont
            ' Sized after the data and font are set, so widths fit the content.
            .AutoResizeColumns()
            .AutoResizeColumnHeadersHeight()
            .AutoResizeRows()

            'create audit record for each of the filter states taking place
            PresentationLayer.Models.AuditTrailsModel.ReportAction(EnumAuditEventCategory.Navigate.ToString, "", EnumAuditEventLabel.screen_viewer_auditTrails.ToString, {dtp.Value.Date.ToString("dd/MM/yyyy")})

        End With
    End Sub

    ''' <summary>
    ''' Unauthorised users get a message and the grid is left unchanged.
    ''' </summary>
    Private Sub CheckNewdate(sender As Object, e As EventArgs)

        Dim messageText As String
        If AuthenticationHelper.IsAuthorised(EnumPermission.AuditTrailView) = False Then
            messageText = AuthenticationHelper.GetNotAuthorisedMessage("view the audit trail")
            Messages.DispMsg(messageText, "OK") 'OK Panel Message.
            Return
        End If

        Dim selectedStartDate As String = dtp.Value.Date.ToString(DATE_FORMAT)
        Dim selectedEndDate As String = dtp.Value.Date.AddDays(1.0).ToString(DATE_FORMAT)

        ' Add the data to the grid
        Dim bindingSource1 As System.Windows.Forms.BindingSource = New System.Windows.Forms.BindingSource()
        For Each auditEvent As PresentationLayer.Models.AuditEventReportObject In PresentationLayer.Models.AuditTrailsModel.GetFilteredAudits(selectedStartDate, selectedEndDate) ' Lookup the data from the db
            bindingSource1.Add(auditEvent)
        Next
        ' A new BindingSource replaces the rows while the existing columns stay.
        dgvAuditTrails.DataSource = bindingSource1

        dgvAuditTrails.Font = reportFont
        ' Same height formula as the grid panel.
        dgvAuditTrails.Height = Skin.Background.FrameSize_Height - Fixed_sn(60) - Fixed_sn(50)

        ' Display the current date range that the data grid is showing
        DisplayAuditTrailsMessage()

        ' Disable the clear button as we are no longer showing search results
        butMenu(eMenuButs.clearSearch).Enabled = False
        PresentationLayer.Models.AuditTrailsModel.ReportAction(EnumAuditEventCategory.Navigate.ToString, "", EnumAuditEventLabel.screen_viewer_auditTrails.ToString, {dtp.Value.Date.ToString("dd/MM/yyyy")})
    End Sub

    Private Sub UpdateSearchResults(searchPhrase As String)
        Dim selectedStartDate As String = dtp.Value.Date.ToString(DATE_FORMAT)
        Dim selectedEndDate As String = dtp.Value.Date.AddDays(1.0).ToString(DATE_FORMAT)

        ' Lookup the data from the db 
        Dim bindingSource1 As System.Windows.Forms.BindingSource = New System.Windows.Forms.BindingSource()
        For Each auditEvent As PresentationLayer.Models.AuditEventReportObject In PresentationLayer.Models.AuditTrailsModel.GetFilteredAuditsBySearchPhrase(selectedStartDate, selectedEndDate, searchPhrase) ' Lookup the data from the db 
            bindingSource1.Add(auditEvent)
        Next
        dgvAuditTrails.DataSource = bindingSource1

        dgvAuditTrails.Font = reportFont
        dgvAuditTrails.Height = Skin.Background.FrameSize_Height - Fixed_sn(60) - Fixed_sn(50)

        ' Display the current date range that the data grid is showing and include the search phrase
        DisplayAuditTrailsMessage(searchPhrase)

        ' Change the page menu depending on the phrase
        butMenu(eMenuButs.clearSearch).Enabled = True
        PresentationLayer.Models.AuditTrailsModel.ReportAction(EnumAuditEventCategory.Navigate.ToString, "", EnumAuditEventLabel.screen_viewer_auditTrails.ToString, {$"{dtp.Value.Date.ToString("dd/MM/yyyy")} - With Search Phrase: {searchPhrase}"})
    End Sub


#Region " Headers and Menus "
    Private Sub DrawHeader_New(ByVal header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, headerPanel, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(headerPanel, header_Text)
    End Sub

    Private Sub DisplayPageMenu()
        MenuArray(eMenuButs.search) = eMenuButs.search & "," & "Search" & "," + "search" & "," & "Blue" & "," & CInt(daltaRa.Common.EnumPermission.AuditTrailView).ToString
        MenuArray(eMenuButs.clearSearch) = eMenuButs.clearSearch & "," & "Clear Search" & "," + "clear" & "," & "Blue" & "," & CInt(daltaRa.Common.EnumPermission.AuditTrailView).ToString
        MenuArray(eMenuButs.Export) = eMenuButs.Export & "," & "Export" & "," + "export" & "," & "Green" & "," & CInt(daltaRa.Common.EnumPermission.AuditTrailExport).ToString
        DrawMenu_New(Me, butMenu, pnlMenu, MenuArray) 'Draw the menu and shows it

        butMenu(eMenuButs.Export).Visible = True
        butMenu(eMenuButs.Export).Enabled = True
        butMenu(eMenuButs.search).Visible = True
        butMenu(eMenuButs.search).Enabled = True
        butMenu(eMenuButs.clearSearch).Visible = True
        ' Clear starts disabled. It is enabled only after a search and disabled again by a date
        ' reload.
        butMenu(eMenuButs.clearSearch).Enabled = False
    End Sub
#End Region

#Region " Buttons "

    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements iFormDisplay_New.PageMenu_Click_New

        ' Upper-cased, so the case of the tag does not matter.
        Select Case sender.Tag.ToString.ToUpper
            Case eMenuButs.Export.ToString.ToUpper
                PresentationLayer.Models.AuditTrailsModel.ReportAction(EnumAuditEventCategory.Navigate.ToString, "", EnumAuditEventLabel.widget_viewer_exportAuditTrails.ToString, {sender.Text})
                ' Opens modally for the selected day and blocks until closed.
                Dim exporterForm = New PresentationLayer.Views.AuditTrailsExporterForm(dtp.Value.Date)
                exporterForm.ShowDialog()
                exporterForm.Dispose()
                Exit Sub
            Case eMenuButs.search.ToString.ToUpper
                PresentationLayer.Models.AuditTrailsModel.ReportAction(EnumAuditEventCategory.Navigate.ToString, "", EnumAuditEventLabel.widget_viewer_exportAuditTrails.ToString, {sender.Text})
                KB_Alpha.Display(Me, Nothing, False, "Search For: ", "", KB_Enter.AlphaEntry, "Enter", Nothing, 100, False, False, 0, 14, 3) 'Open a QWERTY Keyboard
                ' Blocks until the keyboard closes. The entered text comes back in dialogMessage.
                KB_Alpha.ShowDialog() 'Make this Sub wait for the 'Enter' click.
                Call BringHideHeaderFormToFrontIfLocked()
                ' When the software is locked, no search runs.
                If SoftwareLocked() Then Exit Sub 'Check the Software is not locked.
                ' An empty entry leaves the grid and the menu as they were.
                If dialogMessage <> "" Then
                    Dim searchPharase As String = dialogMessage
                    Console.WriteLine($"Search Phrase: {searchPharase}")
                    UpdateSearchResults(searchPharase)
                End If
                Exit Sub
            ' Matched by a literal because the enum name would upper-case to "CLEARSEARCH".
            Case "CLEAR"
                PresentationLayer.Models.AuditTrailsModel.ReportAction(EnumAuditEventCategory.Navigate.ToString, "", EnumAuditEventLabel.widget_viewer_exportAuditTrails.ToString, {sender.Text})
                ' Reuses the date reload, so it applies the same permission check, drops the
                ' search phrase and disables Clear again.
                CheckNewdate(sender, e)


        End Select
    End Sub

    ''' <summary>
    ''' Unsubscribe before disposing so the router no longer holds or calls this form. dialogMessage
    ''' is reset so an old phrase is not reused.
    ''' </summary>
    Public Sub Back_Click(sender As but_IndentedRound, e As EventArgs) Implements iFormDisplay_New.Back_Click
        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        PresentationLayer.Models.AuditTrailsModel.ReportAction(EnumAuditEventCategory.Navigate.ToString, "", EnumAuditEventLabel.widget_viewer_exitScreen.ToString, {dtp.Value.ToString("dd/MM/yyyy")})
        dialogMessage = ""
        Me.Close()
        Me.Dispose()
    End Sub
#End Region

#Region "Modal Image"

    ''' <summary>
    ''' May be raised off the UI thread. Invoke marshals the call and waits for it. Errors are
    ''' logged and not rethrown.
    ''' </summary>
    Private Sub OnGraphicCommand(ByVal sender As Object, ByVal args As wfGraphicEventArgs)
        Graphics_Interpreter.Active_Form = Me

        If showOnGraphics = True Then
            Console.WriteLine("OnGraphics = " & Graphics_Interpreter.Active_Form.Name)
        End If

        Try
            If Me.InvokeRequired = True Then
                Dim d As New wfGraphicEventDelegate(AddressOf Graphics_Interpreter.Graphic_Handler)
                Me.Invoke(d, New Object() {args})
            Else
                Graphics_Interpreter.Graphic_Handler(args)
            End If
        Catch e As Exception
            PresentationLayer.Debug.DebugHelper.WriteDebug(e.ToString)
        End Try
    End Sub

#End Region

End Class
