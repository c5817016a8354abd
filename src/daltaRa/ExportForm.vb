Namespace Export

    ''' <summary>
    ''' The export of records (System > Records > Export), a panel that Exporter hosts: the data to
    ''' export (audit trails, workflow reports, workflows), all records or a range of days, and the
    ''' export through ExportService into the export folder, with its progress and log.
    ''' </summary>
    Public Class ExportForm
        Inherits System.Windows.Forms.Form

        Private butAllDates As New Button
        Private butDateRange As New Button
        Private lblFrom As New Label
        Private lblTo As New Label
        Private dtpFrom As New DateTimePicker
        Private dtpTo As New DateTimePicker
        ' One per ExportService.Enum_Options member, in its order.
        Private chkOptions As CheckBox() = {New CheckBox With {.Text = "Audit Trails"},
                                            New CheckBox With {.Text = "Workflow Reports"},
                                            New CheckBox With {.Text = "Workflows"}}
        Private butExport As New Button
        Private progress As New ProgressBar
        Private lblPercentage As New Label
        Private txtConsole As New TextBox

        Public Sub New()
            ' Exporter places it inside its page.
            TopLevel = False
            FormBorderStyle = FormBorderStyle.None
            BackColor = Skin.MenuPanelGray
            ForeColor = Skin.LightestWhite
            Size = New Size(sn(620), sn(560))

            For Each but As Button In {butAllDates, butDateRange, butExport}
                but.FlatStyle = FlatStyle.Flat
                but.BackColor = Skin.DarkestGray
                but.Parent = Me
            Next
            butAllDates.Text = "All Dates"
            butDateRange.Text = "Date Range"
            butExport.Text = "Export"
            AddHandler butAllDates.Click, Sub() SelectRange(False)
            AddHandler butDateRange.Click, Sub() SelectRange(True)
            AddHandler butExport.Click, AddressOf Export_Click

            lblFrom.Text = "From"
            lblTo.Text = "To"
            For Each dtp As DateTimePicker In {dtpFrom, dtpTo}
                dtp.MaxDate = DateTime.Now.Date
                dtp.Value = DateTime.Now.Date
                dtp.Parent = Me
            Next
            For Each ctrl As Control In {lblFrom, lblTo, progress, lblPercentage, txtConsole}
                ctrl.Parent = Me
            Next
            For Each chk As CheckBox In chkOptions
                chk.Checked = True
                chk.Parent = Me
            Next
            txtConsole.Multiline = True
            txtConsole.ReadOnly = True
            txtConsole.ScrollBars = ScrollBars.Vertical

            SetDateButtonsFontSizeAndBorder(Font, Skin.Orange, 1)
            SetExportButtonFontSizeAndBorder(Font, Skin.Orange, 1)
            SetDateBoxesSize(sn(285), sn(26))
            SelectRange(False)
        End Sub

        ''' <summary>
        ''' Mono's ShowDialog disables every open form, this one inside the dialog too (Windows
        ''' disables top-level windows only): it stays enabled while its page is.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged(e As EventArgs)
            If Not Enabled AndAlso Parent IsNot Nothing AndAlso Parent.Enabled Then Enabled = True
            MyBase.OnEnabledChanged(e)
        End Sub

        Public Sub SetDateButtonsFontSizeAndBorder(ByVal font As Font, ByVal borderColor As Color, ByVal borderWidth As Integer)
            For Each but As Button In {butAllDates, butDateRange}
                SetButton(but, font, borderColor, borderWidth)
            Next
            butAllDates.Left = sn(20)
            butDateRange.Left = Width - sn(20) - butDateRange.Width
            butAllDates.Top = sn(20)
            butDateRange.Top = sn(20)
            Arrange()
        End Sub

        Public Sub SetExportButtonFontSizeAndBorder(ByVal font As Font, ByVal borderColor As Color, ByVal borderWidth As Integer)
            SetButton(butExport, font, borderColor, borderWidth)
            butExport.Width = Width - sn(40)
            Arrange()
        End Sub

        Public Sub SetDateBoxesSize(ByVal width As Integer, ByVal height As Integer)
            dtpFrom.Size = New Size(width, height)
            dtpTo.Size = New Size(width, height)
            Arrange()
        End Sub

        Public Sub SetCheckBoxFont(ByVal font As Font)
            For Each chk As CheckBox In chkOptions
                chk.Font = font
                chk.AutoSize = True
            Next
            Arrange()
        End Sub

        Private Sub SetButton(ByVal but As Button, ByVal font As Font, ByVal borderColor As Color, ByVal borderWidth As Integer)
            but.Font = font
            but.FlatAppearance.BorderColor = borderColor
            but.FlatAppearance.BorderSize = borderWidth
            but.Size = New Size((Width - sn(60)) \ 2, font.Height + sn(16))
        End Sub

        ''' <summary>
        ''' Stacks the rows below the date buttons: the two dates, the check boxes, Export, the
        ''' progress and the log.
        ''' </summary>
        Private Sub Arrange()
            Dim top As Integer = butAllDates.Bottom + sn(15)
            For Each row As Control() In {New Control() {lblFrom, dtpFrom}, New Control() {lblTo, dtpTo}}
                row(0).SetBounds(sn(20), top, sn(120), row(1).Height)
                row(1).Location = New Point(Width - sn(20) - row(1).Width, top)
                top += row(1).Height + sn(10)
            Next
            For Each chk As CheckBox In chkOptions
                chk.Location = New Point(sn(40), top)
                top += chk.Height + sn(5)
            Next
            butExport.Location = New Point(sn(20), top + sn(10))
            top = butExport.Bottom + sn(10)
            lblPercentage.SetBounds(Width - sn(20) - sn(60), top, sn(60), sn(22))
            progress.SetBounds(sn(20), top, lblPercentage.Left - sn(30), sn(22))
            top += sn(32)
            txtConsole.SetBounds(sn(20), top, Width - sn(40), Math.Max(Height - top - sn(20), sn(40)))
        End Sub

        ''' <summary>
        ''' All Dates exports every record (ExportService reads a disabled To date so); Date Range
        ''' the days From to To.
        ''' </summary>
        Private Sub SelectRange(ByVal range As Boolean)
            dtpFrom.Enabled = range
            dtpTo.Enabled = range
            lblFrom.Enabled = range
            lblTo.Enabled = range
            butDateRange.BackColor = If(range, Skin.Orange, Skin.DarkestGray)
            butAllDates.BackColor = If(range, Skin.DarkestGray, Skin.Orange)
        End Sub

        Private Sub Export_Click(sender As Object, e As EventArgs)
            Dim options As Boolean() = chkOptions.Select(Function(c) c.Checked).ToArray()
            If Not options.Contains(True) Then Return
            If dtpTo.Enabled AndAlso dtpFrom.Value.Date > dtpTo.Value.Date Then
                txtConsole.AppendText("'From' must not be after 'To'." & Environment.NewLine)
                Return
            End If

            PresentationLayer.Models.AuditTrailsModel.ReportAction(EnumAuditEventCategory.Navigate.ToString, "", EnumAuditEventLabel.Menu_Navigation.ToString, butExport.Text)
            progress.Value = progress.Minimum
            lblPercentage.Text = ""
            txtConsole.Text = ""
            butExport.Enabled = False
            Cursor = Cursors.WaitCursor
            Try
                Dim controller As New ApplicationLayer.Export.ExportController(New BusinessLayer.ExportService(False, ""))
                controller.Export(options, lblPercentage, progress, dtpFrom, dtpTo, txtConsole)
            Catch ex As Exception
                txtConsole.AppendText("Export Error: " & ex.Message & Environment.NewLine)
                Debug.WriteDebugError(ex)
            Finally
                Cursor = Cursors.Default
                butExport.Enabled = True
            End Try
        End Sub

    End Class

End Namespace
