Imports System.ComponentModel
Imports System.Linq
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database
Imports System.Runtime.InteropServices
Imports daltaRa.Common.FileList
Imports daltaRa.PresentationLayer.Models
Imports daltaRa.ElectronicSignatures
''' <summary>
''' Full-screen viewer for one workflow run's report. The grid sits inside a clipping holder and is
''' scrolled by moving it. Arrows, drag and wheel all keep to the same limits.
''' </summary>
Public Class Viewer_Reports
    Implements Interfaces_VB.iFormDisplay_New


    ''' <summary>
    ''' Indices line up with the eMenuButs values.
    ''' </summary>
    Public butMenu() As but_SimpleButton = New but_SimpleButton(8) {}
    Dim MenuArray(8) As String
    Dim pnlMenu As pnl_SimplePanel
    Dim MyOwner As Form
    Dim dgv As New MyDataGridView
    Dim dgScrollHolder As New pnl_SimplePanel
    Dim dgcover As New pnl_SimplePanel
    Dim ReportId As WorkflowRunListItem = Nothing
    Dim ArrowHolder As pnl_SimplePanel
    Dim UpArrow, dwnArrow As but_IndentedRound
    Dim ArrowHolder_H As pnl_SimplePanel
    Dim LeftArrow, RightArrow As but_IndentedRound
    Private Declare Function SendMessage Lib "user32.dll" _
   (ByVal hWnd As IntPtr, ByVal wMsg As Int32, ByVal wParam As Boolean, ByVal lParam As Int32) As Integer
    Dim ReportSigned As Boolean = False
    Dim HeaderPanel_new As New pnl_SimplePanel

    Dim Logo_new As New pnl_SimplePanel

    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
    Private Const WM_SETREDRAW As Integer = &HB

    ''' <summary>
    ''' The values are positions in butMenu and MenuArray, so they must stay in step with
    ''' DisplayPageMenu.
    ''' </summary>
    Private Enum eMenuButs As Integer
        CSV = 1
        Tab = 2
        ViewWorkflow = 3
        ShowSignatures = 4
        Sign = 5
    End Enum


    Private rep As IQueryable(Of DbWorkflowReport)

    ''' <summary>
    ''' Must run before the form is shown, because the Load handler builds the grid from the
    ''' ReportId set here. The open is audited first, so it is logged even if loading fails later.
    ''' </summary>
    Public Sub Loadform(ByVal sender As Object, ByVal WfRunID As WorkflowRunListItem)
        AuditTrailsModel.ReportAction("Open Record", WfRunID.ToString, EnumAuditEventLabel.RecordOpen.ToString, {WfRunID})
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        ReportId = WfRunID
        ' Opacity 0 and hidden, so nothing shows until Load fades the form in.
        Me.Opacity = 0

        Me.SendToBack()

        Header_New.SetViewerFormSize(Me)
        Me.Visible = False

        DrawHeader_New("Workflow Reports Viewer//[" & WfRunID.WorkflowRunID & "]   " & WfRunID.WorkflowName)
        DisplayPageMenu()

    End Sub
    Private Sub DisplayPageMenu()
        ' The third field matches a Case label in PageMenu_Click_New once upper-cased: "csv"
        ' becomes "CSV".
        MenuArray(1) = "1,Export to CSV ,csv,Green," & 23.ToString
        MenuArray(2) = "1,Export Tab Delimited,Tab,Blue," & 23.ToString
        MenuArray(3) = "1,View Workflow,ViewWorkflow,Blue," & 22.ToString
        If SysData.UofW.Settings.GetSingle("Electronic_Signatures").BoolValue = True Then
            MenuArray(4) = "1,Show Signatures,ShowSignatures,Blue," & 22.ToString
            MenuArray(5) = "1,Sign,Sign,Blue," & 22.ToString
        End If
        Page_Menus_New.DrawMenu_New(Me, butMenu, pnlMenu, MenuArray)
        ManageMenuButtonState()
    End Sub

    ''' <summary>
    ''' Disables ShowSignatures only while e-signatures are on and the run has no sign events. A
    ''' successful SIGN re-enables it.
    ''' </summary>
    Private Sub ManageMenuButtonState()
        If SysData.UofW.Settings.GetSingle("Electronic_Signatures").BoolValue = True Then
            If SigningManager.GetFilteredSignEventsFromDatabase(ReportId.WorkflowRunID).Count = 0 Then
                butMenu(eMenuButs.ShowSignatures).Enabled = False
            End If
        End If
    End Sub

    Private Sub DrawHeader_New(ByVal header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, HeaderPanel_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new, Nothing)
        Header_New.HeaderText(HeaderPanel_new, header_Text)
    End Sub
    Private Sub Viewer_Reports_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' Shown at opacity 0, then faded in before the report is built.
        Me.Show()
        Me.Visible = True
        Transition.fade_in(Me, 4)
        Me.ShowReport()
    End Sub

    Private Sub ShowReport()

        ' Width of the column reserved for the vertical arrow buttons.
        Dim sbw = sn(50) 'Scroll bar width
        Dim PnlMain As New pnl_SimplePanel
        With PnlMain
            .Parent = Me
            Set_SimplePanel_New(PnlMain)
            .Top = Skin.Background.FramePos_top + sn(60)
            .Left = Skin.Background.FramePos_left + sn(10)
            .Width = Skin.Background.FrameSize_Width - sn(20)
            ' Leaves sn(60) above for the header and sn(50) below for ArrowHolder_H, which is
            ' placed directly under this panel.
            .Height = Skin.Background.FrameSize_Height - sn(60) - sn(50)
            .Corners.All = sn(20)
            .BorderColor = Skin.DarkBlue
            .BorderShow = True
            .BorderWidth = sn(2)
            .ColorFillSolid = Color.White
        End With

        With dgScrollHolder
            .Parent = PnlMain
            Set_SimplePanel_New(dgScrollHolder)
            .Top = sn(11)
            .Left = sn(11)
            .Width = PnlMain.Width - (.Left * 2)
            .Height = PnlMain.Height - (.Top * 2)
        End With

        ' WM_SETREDRAW with False stops the grid painting while columns and rows are built. It is
        ' switched back on after LoadReport_4.
        SendMessage(dgv.Handle, WM_SETREDRAW, False, 0)
        With dgv
            .Parent = dgScrollHolder
            .Top = 5
            .Left = 0
            .Width = dgScrollHolder.Width
            .Height = dgScrollHolder.Height - 5
            ' AutoSize lets the grid grow to the full size of its rows and columns. Scrolling
            ' works by moving it to a negative Top and Left inside dgScrollHolder, which clips it,
            ' rather than with the grid's own scroll bars.
            .AutoSize = True
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
            .CellBorderStyle = DataGridViewCellBorderStyle.Single
            .GridColor = Color.Black
            .RowHeadersVisible = False
            ' The order must match the cell indices 0 to 16 set in LoadReport_4. FindRecord also
            ' looks up the "Reference" column by this name.
            Dim ColHeadings() As String = {"Reference", "Time Stamp", "Task ID", "Tool_ID", "ToolWash", "ToolPrime",
             "Input_ID", "Input_Barcode", "Aux_ID", "Aux_Barcode", "Output_ID", "Output_Barcode", "Mixing",
             "Action", "Volume", "Status", "StatusDetails"}
            .ColumnCount = ColHeadings.Count
            For c As Integer = 0 To ColHeadings.Count - 1
                .Columns(c).Name = ColHeadings(c)
                .Columns(c).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                .Columns(c).ReadOnly = True
            Next
            .Font = eFont.Font("Arial Narrow", sn(8), FontStyle.Regular)

            ' Selection is invisible by default, so only cells given their own selection colours
            ' in FindRecord show as selected.
            .DefaultCellStyle.SelectionBackColor = .DefaultCellStyle.BackColor
            .DefaultCellStyle.SelectionForeColor = .DefaultCellStyle.ForeColor


            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToOrderColumns = False
            .AllowUserToResizeColumns = False
            .AllowUserToResizeRows = False
            .ColumnHeadersDefaultCellStyle.BackColor = Skin.Orange
            .ColumnHeadersDefaultCellStyle.ForeColor = Skin.Black
            .ColumnHeadersDefaultCellStyle.Padding = New Padding(sn(10), sn(2), sn(10), sn(2))
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize


            .RowsDefaultCellStyle.Padding = New Padding(sn(10), sn(2), sn(10), sn(2))
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            .BorderStyle = BorderStyle.None
            dgv.BackgroundColor = Color.White
            .AllowDrop = False
            .Enabled = True

            AddHandler .MouseMove, AddressOf mover
            AddHandler .MouseDown, AddressOf downer
            AddHandler .MouseUp, AddressOf upper

            AddHandler .CellDoubleClick, AddressOf FindRecord

        End With


        LoadReport_4()
        SendMessage(dgv.Handle, WM_SETREDRAW, True, 0)

        dgv.Refresh()
        ArrowHolder = New pnl_SimplePanel
        With ArrowHolder
            .Parent = Me
            Set_SimplePanel_New(ArrowHolder)
            .BorderShow = False
            .Width = sbw
            .Left = Skin.Background.FramePos_right - .Width - sn(5)
            .Top = PnlMain.Top + dgScrollHolder.Top
            .Height = dgScrollHolder.Height
            .ColorFillSolid = Color.Transparent
            .Enabled = True
        End With

        UpArrow = New but_IndentedRound
        With UpArrow
            .Parent = ArrowHolder
            Set_ArrowButton_New(UpArrow, ButtonDirection.Down)
            .Height = sn(40)
            .Width = sn(40)
            .CanLock = False
            .Left = sn(5)
            ' UpArrow is drawn pointing down and sits below the centre; its click moves the grid
            ' up to reveal later rows. The two buttons leave a sn(40) gap around the centre. With
            ' a holder 600 high, sn(20) = 20 and sn(40) = 40, UpArrow's top is 320 and dwnArrow
            ' spans 240 to 280.
            .Top = (ArrowHolder.Height / 2) + sn(20)
            .Enabled = False
            AddHandler .ButCLick, AddressOf UpArrow_Click
        End With

        dwnArrow = New but_IndentedRound
        With dwnArrow
            .Parent = ArrowHolder
            Set_ArrowButton_New(dwnArrow, ButtonDirection.Up)
            .CanLock = False
            .Height = sn(40)
            .Width = sn(40)
            .Left = sn(5)
            .Top = (ArrowHolder.Height / 2) - sn(20) - .Height
            .Enabled = False
            AddHandler .ButCLick, AddressOf DwnArrow_Click
        End With

        ArrowHolder_H = New pnl_SimplePanel
        With ArrowHolder_H
            .Parent = Me
            Set_SimplePanel_New(ArrowHolder_H)
            .BorderShow = False
            .Width = PnlMain.Width
            .Left = PnlMain.Left
            .Top = PnlMain.Top + PnlMain.Height
            .Height = sn(50)
            .ColorFillSolid = Color.Transparent
            .Enabled = True
        End With

        LeftArrow = New but_IndentedRound
        With LeftArrow
            .Parent = ArrowHolder_H
            Set_ArrowButton_New(LeftArrow, ButtonDirection.Right)
            .Height = sn(40)
            .Width = sn(40)
            .CanLock = False
            .Top = sn(5)
            ' Same layout sideways: LeftArrow sits right of centre and moves the grid left to
            ' reveal later columns.
            .Left = (ArrowHolder_H.Width / 2) + sn(20)
            .Enabled = False
            AddHandler .ButCLick, AddressOf LeftArrow_Click
        End With

        RightArrow = New but_IndentedRound
        With RightArrow
            .Parent = ArrowHolder_H
            Set_ArrowButton_New(RightArrow, ButtonDirection.Left)
            .CanLock = False
            .Height = sn(40)
            .Width = sn(40)
            .Top = sn(5)
            .Left = (ArrowHolder_H.Width / 2) - sn(20) - .Width
            .Enabled = False
            AddHandler .ButCLick, AddressOf RightArrow_Click
        End With

        ' When the grid is taller than its holder, the panel narrows by sbw so the vertical arrow
        ' column fits beside it.
        If dgv.Height > dgScrollHolder.Height Then
            PnlMain.Width = Skin.Background.FrameSize_Width - sn(20) - sbw
        Else
            PnlMain.Width = Skin.Background.FrameSize_Width - sn(20)
        End If
        dgScrollHolder.Width = PnlMain.Width - dgScrollHolder.Left * 2
        dgv.Width = dgScrollHolder.Width - dgv.Left * 2
        ' Cells hold strings, so this sort is textual: "10" comes before "9". It replaces the
        ' descending order used while loading.
        dgv.Sort(dgv.Columns(0), ListSortDirection.Ascending)
        dgv.Refresh()
        SetArrows()
        Me.Focus()
    End Sub
    Private Sub LoadReport_4()
        SysTools.WaitDisplay(Me, True, "Loading Report...")
        rep = WFData.UofW.WfReports.SelectReportData(ReportId.WorkflowRunID)
        Dim rep2 = rep.OrderByDescending(Function(item) item.Reference)

        Dim ReportData As New List(Of List(Of String))
        ' Starts at -1 so the first row gets index 0.
        Dim rowCount As Integer = -1
        Dim oldref As String = String.Empty
        ' Only used in the progress text.
        Dim lastrow As Integer = rep.Count
        Dim lst As New List(Of DataGridViewRow)
        For Each item As DbWorkflowReport In rep2

            rowCount = rowCount + 1
            ' Updates the wait text every 10 rows (rows 1, 11, 21 and so on), e.g. "Loading Report
            ' 11 of 250".
            If rowCount Mod 10 = 0 Then
                SysTools.WaitDisplay(Me, True, "Loading Report " & (rowCount + 1).ToString & " of " & lastrow.ToString)
            End If
            ' b is empty, so each cell gets just the field's text, and a field that is Nothing
            ' becomes "" rather than Nothing. FindRecord calls ToString on these values.
            Dim b As String = ""

            Dim rw As New DataGridViewRow()
            rw.CreateCells(dgv)
            rw.Cells(0).Value = String.Format("{0}{1}{0}", b, item.Reference)
            rw.Cells(1).Value = String.Format("{0}{1}{0}", b, item.Time_Stamp)
            rw.Cells(2).Value = String.Format("{0}{1}{0}", b, item.Task_ID)
            rw.Cells(3).Value = String.Format("{0}{1}{0}", b, item.Tool_ID)
            rw.Cells(4).Value = String.Format("{0}{1}{0}", b, item.ToolWash)
            rw.Cells(5).Value = String.Format("{0}{1}{0}", b, item.ToolPrime)
            rw.Cells(6).Value = String.Format("{0}{1}{0}", b, item.Input_ID)
            rw.Cells(7).Value = String.Format("{0}{1}{0}", b, item.Input_Barcode)
            rw.Cells(8).Value = String.Format("{0}{1}{0}", b, item.Aux_ID)
            rw.Cells(9).Value = String.Format("{0}{1}{0}", b, item.Aux_Barcode)
            rw.Cells(10).Value = String.Format("{0}{1}{0}", b, item.Output_ID)
            rw.Cells(11).Value = String.Format("{0}{1}{0}", b, item.Output_Barcode)
            rw.Cells(12).Value = String.Format("{0}{1}{0}", b, item.Mixing)
            rw.Cells(13).Value = String.Format("{0}{1}{0}", b, item.Action)
            rw.Cells(14).Value = String.Format("{0}{1}{0}", b, item.Volume)
            rw.Cells(15).Value = String.Format("{0}{1}{0}", b, item.Status)
            rw.Cells(16).Value = String.Format("{0}{1}{0}", b, item.StatusDetails)
            lst.Add(rw)
        Next
        ' Rows are added in one call rather than one by one during the loop.
        dgv.Rows.AddRange(lst.ToArray)

        SysTools.WaitDisplay(Me, False)

    End Sub


    ''' <summary>
    ''' Runs on the worker thread, so every grid change goes through dgv.Invoke.
    ''' </summary>
    Private Sub LoadReport_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles LoadReport.DoWork
        WFData.OpenDatabase("WFRunDataBase")
        rep = WFData.UofW.WfReports.SelectReportData(ReportId.WorkflowRunID)
        Dim rep2 = rep.OrderByDescending(Function(item) item.Reference)

        Dim ReportData As New List(Of List(Of String))
        Dim rowCount As Integer = -1
        Dim it As New List(Of String)
        Dim oldref As String = String.Empty
        Dim lastrow As Integer = rep.Count - 1
        For Each item As DbWorkflowReport In rep2
            rowCount = rowCount + 1
            LoadReport.ReportProgress((rowCount * 100) / lastrow, ("Loading.." & rowCount.ToString))
            dgv.Invoke(New AddRowInvoker(AddressOf AddRow))
            Dim b As String = ""
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 1, String.Format("{0}{1}{0}", b, item.Reference))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 2, String.Format("{0}{1}{0}", b, item.Time_Stamp))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 3, String.Format("{0}{1}{0}", b, item.Task_ID))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 4, String.Format("{0}{1}{0}", b, item.ToolWash))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 5, String.Format("{0}{1}{0}", b, item.ToolPrime))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 6, String.Format("{0}{1}{0}", b, item.Input_ID))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 7, String.Format("{0}{1}{0}", b, item.Input_Barcode))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 8, String.Format("{0}{1}{0}", b, item.Aux_ID))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 9, String.Format("{0}{1}{0}", b, item.Aux_Barcode))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 10, String.Format("{0}{1}{0}", b, item.Output_ID))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 11, String.Format("{0}{1}{0}", b, item.Output_Barcode))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 12, String.Format("{0}{1}{0}", b, item.Mixing))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 13, String.Format("{0}{1}{0}", b, item.Action))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 14, String.Format("{0}{1}{0}", b, item.Volume))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 15, String.Format("{0}{1}{0}", b, item.Status))
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), rowCount, 16, String.Format("{0}{1}{0}", b, item.StatusDetails))
        Next

        If LoadReport.CancellationPending Then
            e.Cancel = True
            LoadReport.ReportProgress(100, ("Cancelled"))
        End If
    End Sub
    Private Sub LoadReport_ProgressChanged(ByVal sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles LoadReport.ProgressChanged
        SysTools.WaitDisplay(Me, True, e.ProgressPercentage.ToString() + "% complete.")
    End Sub
    Private Sub LoadReport_Completed(ByVal sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles LoadReport.RunWorkerCompleted

        If e.Error IsNot Nothing Then
            SysTools.WaitDisplay(Me, True, "Error occurred!")
        ElseIf e.Cancelled Then
            SysTools.WaitDisplay(Me, True, "Task Cancelled!")
        Else
            SysTools.WaitDisplay(Me, True, "Error completed!")
        End If

    End Sub
    Private Delegate Sub AddRowInvoker()
    ''' <summary>
    ''' This is a dg invoke
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddRow()
        If dgv.InvokeRequired Then
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData))
        Else
            dgv.Rows.Add()
        End If
    End Sub
    Private Delegate Sub AddRowDataInvoker(r As Integer, c As Integer, text As String)
    ''' <summary>
    ''' Calls itself again on the UI thread when reached from another thread.
    ''' </summary>
    Private Sub AddRowData(r As Integer, c As Integer, text As String)
        If dgv.InvokeRequired Then
            dgv.Invoke(New AddRowDataInvoker(AddressOf AddRowData), r, c, text)
        Else
            dgv.Rows(r).Cells(c).Value = text
        End If
    End Sub
   
    Private Sub UpArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Each click moves by a quarter of the visible height and clamps at the last page.
        ' Example: with a grid 2000 high and a holder 600 high, the lowest Top is -1400. Steps of
        ' 150 reach it on the tenth click, which is clamped.
        If Math.Abs(dgv.Top) < dgv.Height - dgScrollHolder.Height Then
            dgv.Top = (dgv.Top - (dgScrollHolder.Height * 0.25))
            If Math.Abs(dgv.Top) > dgv.Height - dgScrollHolder.Height Then dgv.Top = -1 * (dgv.Height - dgScrollHolder.Height)
        End If
        dgv.Refresh()
        SetArrows()
    End Sub
    Private Sub DwnArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Moves back toward the first row by a quarter of the visible height, never past Top = 0.
        If dgv.Top < 0 Then
            dgv.Top = (dgv.Top + (dgScrollHolder.Height * 0.25))
            If dgv.Top > 0 Then dgv.Top = 0
        End If
        dgv.Refresh()
        SetArrows()
    End Sub
    Private Sub LeftArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Math.Abs(dgv.Left) < dgv.Width - dgScrollHolder.Width Then
            dgv.Left = (dgv.Left - (dgScrollHolder.Width * 0.25))
            If Math.Abs(dgv.Left) > dgv.Width - dgScrollHolder.Width Then dgv.Left = -1 * (dgv.Width - dgScrollHolder.Width)
        End If
        dgv.Refresh()
        SetArrows()
    End Sub
    Private Sub RightArrow_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If dgv.Left < 0 Then
            dgv.Left = (dgv.Left + (dgScrollHolder.Width * 0.25))
            If dgv.Left > 0 Then dgv.Left = 0
        End If
        dgv.Refresh()
        SetArrows()
    End Sub
    ''' <summary>
    ''' These conditions mirror the limits in the arrow handlers and MoveReport. Change them
    ''' together, or a button can stay enabled at a limit.
    ''' </summary>
    Private Sub SetArrows()

        If dgv.Top < 0 Then
            dwnArrow.Enabled = True
        Else
            dwnArrow.Enabled = False
        End If

        If Math.Abs(dgv.Top) < dgv.Height - dgScrollHolder.Height Then
            UpArrow.Enabled = True
        Else
            UpArrow.Enabled = False
        End If

        If Math.Abs(dgv.Left) < dgv.Width - dgScrollHolder.Width Then
            LeftArrow.Enabled = True
        Else
            LeftArrow.Enabled = False
        End If

        If dgv.Left < 0 Then
            RightArrow.Enabled = True
        Else
            RightArrow.Enabled = False
        End If


    End Sub

    Private Sub Changescroll(ByVal sender As Object, ByVal topvalue As Single)
        SetArrows()
    End Sub
    Private xstart, ystart As Integer
    Private pnlstart_Y, pnlstart_X As Integer

    Private Sub upper(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        xstart = 0
        ystart = 0
        pnlstart_X = dgv.Top
        pnlstart_Y = dgv.Left

        doScroll = False
    End Sub
    Private Sub downer(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        xstart = e.X
        ystart = e.Y
        doScroll = True
    End Sub

    Dim Ymove, Xmove As Integer
    Private Sub MoveReport(ByVal xDist As Integer, ByVal yDist As Integer)
        ' The 4-pixel dead zone keeps clicks and double-clicks from nudging the grid. e.X and e.Y
        ' are relative to dgv, which moves with each shift, so every move reports only the
        ' distance since the last shift. That is why xstart and ystart stay fixed for the whole
        ' drag.
        If Math.Abs(yDist - ystart) > 4 Or Math.Abs(xDist - xstart) > 4 Then
            Ymove = yDist - ystart
            Xmove = xDist - xstart
            If Math.Abs(Xmove) > 4 Or Math.Abs(Ymove) > 4 Then
                Dim setX As Integer
                ' Each axis is clamped to the range -(dgv size - holder size) to 0. When the grid
                ' fits the holder on an axis, that axis keeps its position.
                If dgv.Width <= dgScrollHolder.Width Then
                    setX = dgv.Left
                ElseIf (dgv.Left + Xmove) > 0 Then
                    setX = 0
                ElseIf (Math.Abs(dgv.Left + Xmove) + dgScrollHolder.Width) < dgv.Width Then
                    setX = dgv.Left + Xmove
                Else
                    setX = -1 * (dgv.Width - dgScrollHolder.Width)
                End If
                Dim setY As Integer
                If dgv.Height <= dgScrollHolder.Height Then
                    setY = dgv.Top
                ElseIf (dgv.Top + Ymove > 0) Then
                    setY = 0
                ElseIf (Math.Abs(dgv.Top + Ymove) + dgScrollHolder.Height) < dgv.Height Then
                    setY = dgv.Top + Ymove
                Else
                    setY = -1 * (dgv.Height - dgScrollHolder.Height)
                End If

                If setX <> dgv.Left Or setY <> dgv.Top Then
                    dgv.Top = setY
                    dgv.Left = setX
                    dgv.Refresh()
                End If
            End If
        End If
        SetArrows()
    End Sub
    Dim doScroll As Boolean = False
    Private Sub mover(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If doScroll Then MoveReport(e.X, e.Y)


    End Sub
    ''' <summary>
    ''' scroll report vertically with mouse wheel
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub ScrollMouse(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        ' One wheel notch (Delta 120) moves the grid 60 pixels, and a positive Delta moves it down
        ' toward the first row. MoveReport subtracts ystart, which is 0 except during a drag.
        Dim setY As Integer = e.Delta / 2
        MoveReport(0, setY)
    End Sub
   
    ''' <summary>
    ''' List the record properties on double click
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FindRecord(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)

        ' Header cells report -1 and are ignored.
        If e.RowIndex > -1 AndAlso e.ColumnIndex > -1 Then
            Dim vlu As String = dgv.Rows(e.RowIndex).Cells(e.ColumnIndex).Value.ToString
            Dim ColcmsName = dgv.Columns(e.ColumnIndex).Name

            ' A value starting "@WFR" refers to another row's Reference. Every "@" is removed.
            ' Then, in the same column, each row whose Reference equals the rest and whose cell is
            ' neither empty nor another link is highlighted. Each match becomes CurrentCell in
            ' turn, so the last one stays current.
            If vlu.StartsWith("@WFR") Then
                vlu = Replace(vlu, "@", "")

                For row As Integer = 0 To dgv.Rows.Count - 1
                    Dim searchreference As Boolean = CBool(dgv.Rows(row).Cells("Reference").Value.ToString = vlu)
                    Dim cellvalue As Boolean = CBool((dgv.Rows(row).Cells(ColcmsName).Value.ToString <> String.Empty))
                    Dim isLink As Boolean = CBool(dgv.Rows(row).Cells(ColcmsName).Value.ToString.StartsWith("@WFR"))
                    If searchreference And cellvalue And Not isLink Then

                        dgv.CurrentCell = dgv.Rows(row).Cells(ColcmsName)
                        dgv.CurrentCell.Style.SelectionBackColor = Skin.DarkGray
                        dgv.CurrentCell.Style.SelectionForeColor = Skin.LightestWhite

                    End If
                Next

            End If
        End If

    End Sub

#Region "Button Procs"
    ''' <summary>
    ''' Close the screen
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub Back_Click(sender As but_IndentedRound, e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        ' Pairs with the open entry written in Loadform. It is logged before Close and Dispose.
        AuditTrailsModel.ReportAction("Close Record", ReportId.ToString, EnumAuditEventLabel.RecordClose.ToString, {ReportId})

        Msg.dialogMessage = ""
        Me.Close()
        Me.Dispose()

    End Sub

    Public Sub PageMenu_Click_New(sender As daltaRa.but_SimpleButton, e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Navigation.ToString, {sender.Text})
        Select Case sender.Tag.ToString.ToUpper
            Case "CSV"
                ' Export reads the run again from the database, so grid sorting or highlighting
                ' has no effect on the file.
                Dim ds = WFData.UofW.WfReports.SelectReportData(ReportId.WorkflowRunID)
                Reports.ReportExport(Me, ds, ",", ReportId, ".csv")

                AuditTrailsModel.ReportAction("Export Record", ReportId.ToString, EnumAuditEventLabel.RecordExport.ToString, {ReportId})

            Case "TAB"
                Dim ds = WFData.UofW.WfReports.SelectReportData(ReportId.WorkflowRunID)
                Reports.ReportExport(Me, ds, vbTab, ReportId, ".tab")
                AuditTrailsModel.ReportAction("Export Record", ReportId.ToString, EnumAuditEventLabel.RecordExport.ToString, {ReportId})

            Case "VIEWWORKFLOW"
                ' ShowDialog blocks until the workflow editor closes, so the header is hidden only
                ' for that time.
                GlobalForms.we = New Editor_Workflow
                GlobalForms.we.LoadFormWithWorkflowRunID(ReportId.WorkflowRunID, False)
                Me.HeaderPanel_new.Hide()
                GlobalForms.we.ShowDialog()
                Me.HeaderPanel_new.Show()

            Case "SHOWSIGNATURES"
                ShowSignatures(Me, SignatureRecordCategory.Report, ReportId.WorkflowRunID)

            Case "SIGN"
                Dim signed = SignDocument(Me, "Report: " & ReportId.WorkflowRunID, ReportId.WorkflowRunID, ElectronicRecordType.WorkflowReport, (New daltaRaDateTime).GetStandardDateString(False))
                If signed Then butMenu(eMenuButs.ShowSignatures).Enabled = True

        End Select

    End Sub

#End Region

End Class
