Imports daltaRa.Database
Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Newtonsoft.Json
Imports Interfaces_VB
Imports Interfaces_Instruments
Imports daltaRa.ElectronicSignatures

''' <summary>
''' Borderless dialog for one qualification type (IQ, OQ or PQ), chosen by the setting ID passed to
''' Loadform_panel. It shows the last signature and lets an authorised user view the history or sign
''' again.
''' </summary>
Public Class Editor_QualificationCheck
    Implements Interfaces_VB.iFormDisplay_New

    Public butMenu(8) As but_SimpleButton
    Dim MenuArray(8) As String
    Private pnl As pnl_SimplePanel
    Private MyOwner As Form
    Private asPanel As Object = False

    Private IqPqOq_Checkbox As CustomCheckBox

    Public pnlSettingsEditor As pnl_SimplePanel
    Public backPanel As pnl_SimplePanel
    Public scrollholder As pnl_SimplePanel
    Public pnlListscroll As pnl_SimplePanel
    Public ListUpArrow As but_IndentedRound
    Public ListDownArrow As but_IndentedRound

    Public NumberOfSettingsButs As Integer = 0
    Public NumberOfVisibleSettingsButs As Integer = 5
    Public ListTopBut As Integer = 0
    Public butHeight As Integer = Page_Menus_New.sbheight + sn(6)
    Public ButList As List(Of but_ListButton)

    Public butFunc(2) As but_SimpleButton
    Public but_Func(2) As ButtonProperties
    Public but_exit As but_SimpleButton
    Public spacer As Integer = sn(6)
    Public but_confirm As but_SimpleButton
    Public but_viewConfirm As but_SimpleButton

    Public fwidth As Integer = 0, fheight As Integer = 0, fTop As Integer = 0, fLeft As Integer = 0, listTop As Integer = 0, ListHeight As Integer = 0

    ''' <summary>
    ''' These IDs are used both to filter signature events and as the button Tag, so the signing and
    ''' history calls work on the same record.
    ''' </summary>
    Dim IQ_ELECTRONIC_RECORD_ID As String = "IQ_Confirmation"
    Dim OQ_ELECTRONIC_RECORD_ID As String = "OQ_Confirmation"
    Dim PQ_ELECTRONIC_RECORD_ID As String = "PQ_Confirmation"
    Dim SETTING_ID As String
    Dim VIEW_SIGNATURES As Boolean = True
    Dim reportFont As Font = eFont.Font("Arial Narrow", sn(10), Drawing.FontStyle.Regular)
    Dim lastConfirmation As daltaRa.ElectronicSignatures.SignEvent
    Dim qualificationType As String
    Dim qualificationID As String = ""
    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
    End Sub

    Public Sub Back_Click(sender As but_IndentedRound, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
    End Sub
    ''' <summary>
    ''' SETTING_ID must be assigned before DrawQualificationCheckEditor runs, because the drawing
    ''' step reads the setting and derives the qualification type from it.
    ''' </summary>
    Friend Sub Loadform_panel(sender As Object, settingID As String, Optional permission As Common.EnumPermission = Nothing)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        asPanel = True

        Visible = False
        WindowState = FormWindowState.Normal
        FormBorderStyle = Windows.Forms.FormBorderStyle.None

        Width = SystemSettings.frmPageWidth
        Left = 0
        Top = Skin.Background.FramePos_top
        Height = SystemSettings.frmPageHeight * 0.915F
        StartPosition = FormStartPosition.Manual

        ' With TransparencyKey equal to BackColor, the form's own background is see-through, so
        ' only the panels drawn on it show.
        BackColor = Skin.FormTransparencyKey
        TransparencyKey = BackColor
        Opacity = 0.5

        pnl = New pnl_SimplePanel
        With pnl
            .Parent = Me
            Set_SimplePanel_New(pnl)
            .ColorFillSolid = Skin.Orange
            .Width = sn(800)
            .Top = Me.Height * 0.24F
            .Height = Me.Height * 0.4F
            .Left = Me.Width / 2 - .Width / 2
            .Visible = False
            .Corners.All = Skin.Panels.PanelCornerRadius
        End With

        ' The editor frame is pnl inset by marginSides left and right and by marginTop top and
        ' bottom, so fwidth is pnl.Width minus twice marginSides.
        Dim marginTop As Integer = sn(10)
        Dim marginSides As Integer = sn(20)
        fLeft = pnl.Left + marginSides
        fwidth = pnl.Width - (marginSides * 2)
        fTop = pnl.Top + marginTop
        fheight = pnl.Height - (marginTop * 2)

        NumberOfVisibleSettingsButs = 9
        listTop = sn(50)
        Dim LocationPoint = New Point(fLeft, fTop)
        Dim SizePoint = New Size(fwidth, fheight)

        Me.Opacity = 1
        Me.SendToBack()
        Me.Visible = False
        SETTING_ID = settingID

        DrawQualificationCheckEditor(simple:=True, withExitBut:=False, hide_Description_Panel:=False)
        ' The outer panel is resized to wrap the editor, with one marginTop of border above and
        ' one below.
        pnl.Height = pnlSettingsEditor.Height + marginTop * 2

        pnlSettingsEditor.Visible = True

        RunCommands.ConnectToDaltara(False, False, False, True, True, True)

    End Sub

    Public Sub DrawQualificationCheckEditor(Optional simple As Boolean = False, Optional withExitBut As Boolean = False, Optional hide_Description_Panel As Boolean = False)
        Dim ButOffset As Integer = 35, lowerMargin As Integer = 0
        Dim ListHeight = fheight
        If withExitBut Then ListHeight -= sn(ButOffset)

        Dim setting As DbSetting = daltaRa.Database.UofW.UofWork.Settings.GetSingle(SETTING_ID)
        SetQualificationProperties()

        ' The editor panel is only created once, so its title text is only set on the first call.
        ' backPanel is laid out again and re-texted on every call.
        If IsNothing(pnlSettingsEditor) Then
            pnlSettingsEditor = New pnl_SimplePanel
            With pnlSettingsEditor
                .Visible = True
                .Parent = Me
                .BringToFront()
                Set_SimplePanel_New(pnlSettingsEditor)
                .ColorFillSolid = Skin.Dialog.DialogMessagePanel
                .BorderFillBlend = Skin.Panels.PanelBorderBlendLight
                .Corners.All = Skin.Panels.PanelCornerRadius
                .BorderShow = True
                .BorderWidth = sn(2)
                .BorderColor = Color.AliceBlue
                .Top = fTop
                .Left = fLeft
                .Width = fwidth
                .Height = fheight
                .Font = eFont.Font("Calibri", sn(14), Drawing.FontStyle.Regular)
                .ForeColor = Color.AliceBlue
                .TextAlign = ContentAlignment.TopCenter
                .Text = vbNewLine + String.Format("{0} Confirmation", qualificationType)
            End With
        End If

        If IsNothing(backPanel) Then backPanel = New pnl_SimplePanel
        With backPanel
            .Parent = pnlSettingsEditor
            Set_SimplePanel_New(backPanel)
            .Corners.All = sn(12)
            .ColorFillSolid = Color.Transparent
            .BorderColor = Skin.MidGray
            .BorderWidth = sn(1)
            .BorderShow = False
            .Top = listTop
            .BackColor = Color.Transparent
            .Width = pnlSettingsEditor.Width - .Left - sn(50)
            .Left = pnlSettingsEditor.Width / 2 - .Width / 2
            .Height = pnlSettingsEditor.Height - .Top - sn(20)
            .Font = eFont.Font("Calibri", sn(14), Drawing.FontStyle.Regular)
            .ForeColor = Color.AliceBlue
            .TextAlign = ContentAlignment.TopLeft
            .Text = GetLastConfirmedQualificationText(qualificationType, lastConfirmation)
        End With


        If IsNothing(but_exit) Then
            but_exit = New but_SimpleButton
            With but_exit
                .Visible = True
                .Parent = backPanel
                .BringToFront()


                Set_SimpleButton_New(but_exit)
                .Height = sn(30)
                .Top = backPanel.Height - .Height
                .Width = sn(100)
                .Left = backPanel.Width - .Width
                .Font = eFont.Font("Calibri", sn(14), Drawing.FontStyle.Regular)
                .TextAlign = ContentAlignment.TopCenter
                .Text = "Close"
                .ColorFillSolid = Skin.DarkestGray
                .BorderShow = True
                .BorderWidth = sn(1)
                .BorderColor = Color.Orange
                .ForeColor = Color.AliceBlue

                AddHandler .ButClick, AddressOf CloseForm
            End With

        End If

        If IsNothing(but_viewConfirm) Then
            but_viewConfirm = New but_SimpleButton
            With but_viewConfirm
                .Visible = True
                .Parent = backPanel
                .BringToFront()


                Set_SimpleButton_New(but_viewConfirm)
                .Height = sn(30)
                .Top = backPanel.Height - .Height
                .Width = sn(150)
                .Left = backPanel.Width - .Width - sn(20) - but_exit.Width
                .Font = eFont.Font("Calibri", sn(14), Drawing.FontStyle.Regular)
                .TextAlign = ContentAlignment.TopCenter
                .Text = "View History"
                .Tag = qualificationID
                .ColorFillSolid = Skin.DarkestGray
                .BorderShow = True
                .BorderWidth = sn(1)
                .BorderColor = Color.Orange
                .ForeColor = Color.AliceBlue
                ' Viewing the history needs RunTask permission.
                .AuthTask = Common.EnumPermission.RunTask
                AddHandler .ButClick, AddressOf ViewSignaturesClick
            End With

        End If

        If IsNothing(but_confirm) Then
            but_confirm = New but_SimpleButton
            With but_confirm
                .Visible = True
                .Parent = backPanel
                .BringToFront()


                Set_SimpleButton_New(but_confirm)
                .Height = sn(30)
                .Top = backPanel.Height - .Height
                .Width = sn(300)
                ' The buttons are placed right to left with 20 units between them. In sn units,
                ' Close starts at W-100, View History at W-270 and Confirm at W-590. but_exit and
                ' but_viewConfirm must be created before this line because their widths are read
                ' here.
                .Left = backPanel.Width - .Width - sn(40) - but_viewConfirm.Width - but_exit.Width
                .Font = eFont.Font("Calibri", sn(14), Drawing.FontStyle.Regular)
                .TextAlign = ContentAlignment.TopCenter

                ' A value of 1 means this qualification has already been signed at least once.
                ' ConfirmClick writes that value.
                If setting.Value = 1 Then
                    .Text = String.Format("Reconfirm {0}", qualificationType)
                Else
                    .Text = String.Format("Confirm {0}", qualificationType)
                End If

                .Tag = qualificationID
                .ColorFillSolid = Skin.DarkestGray
                .BorderShow = True
                .BorderWidth = sn(1)
                .BorderColor = Color.Orange
                .ForeColor = Color.AliceBlue
                ' Confirming needs the ConfirmPQ permission for all three qualification types, not
                ' only PQ.
                .AuthTask = Common.EnumPermission.ConfirmPQ
                AddHandler .ButClick, AddressOf ConfirmClick
            End With

        End If
    End Sub

    ''' <summary>
    ''' The checks run in the order IQ, PQ, OQ, and the first substring match wins. If no check
    ''' matches, qualificationType, qualificationID and lastConfirmation keep their previous values.
    ''' </summary>
    Private Sub SetQualificationProperties()
        If SETTING_ID.Contains("IQ") Then
            qualificationType = "Installation Qualification"
            lastConfirmation = SigningManager.GetLastEventFromFilteredEvents(IQ_ELECTRONIC_RECORD_ID)
            qualificationID = IQ_ELECTRONIC_RECORD_ID
        ElseIf SETTING_ID.Contains("PQ") Then
            qualificationType = "Performance Qualification"
            lastConfirmation = SigningManager.GetLastEventFromFilteredEvents(PQ_ELECTRONIC_RECORD_ID)
            qualificationID = PQ_ELECTRONIC_RECORD_ID
        ElseIf SETTING_ID.Contains("OQ") Then
            qualificationType = "Operational Qualification"
            lastConfirmation = SigningManager.GetLastEventFromFilteredEvents(OQ_ELECTRONIC_RECORD_ID)
            qualificationID = OQ_ELECTRONIC_RECORD_ID
        End If
    End Sub

    ''' <summary>
    ''' With no signature event, the text says the qualification has not been confirmed. The leading
    ''' newline leaves a blank line above the text in the panel.
    ''' </summary>
    Private Function GetLastConfirmedQualificationText(qualificationType As String, lastConfirmation As SignEvent) As String
        Dim lastConfirmedText As String = vbNewLine

        If Not lastConfirmation Is Nothing Then
            lastConfirmedText &= String.Format("The {0} was last confirmed on: ", qualificationType) & vbNewLine &
                            String.Format("    Date : {0}", lastConfirmation.timeStamp) & vbNewLine &
                            String.Format("    Username : {0}", lastConfirmation.userName) & vbNewLine &
                            String.Format("    Comment : {0}", lastConfirmation.signatureComment)
        Else
            lastConfirmedText &= String.Format("The {0} has not been confirmed.", qualificationType)
        End If
        Return lastConfirmedText
    End Function

    Private Sub ViewSignaturesClick(sender As but_SimpleButton, e As MouseEventArgs)
        ' The Tag holds the record ID. For example, "IQ_Confirmation" is shown as "IQ
        ' Confirmation".
        Helpers.ShowSignatures(Me, sender.Tag.ToString.Replace("_", " "), sender.Tag)
        but_viewConfirm.HLState = False
    End Sub

    Private Sub ConfirmClick(sender As but_SimpleButton, e As MouseEventArgs)
        ' The current standard date string is passed into the signature as part of the signed
        ' content.
        Dim standardDateString = New Common.daltaRaDateTime().GetStandardDateString
        Dim sign As Boolean = Helpers.SignDocument(Me, sender.Tag.ToString.Replace("_", " "), sender.Tag, ElectronicSignatures.ElectronicRecordType.IqPqOqConfirmation, standardDateString)
        If sign = True Then
            ' The last event is read again after signing so that the panel shows the signature
            ' just made, not the one cached when the form opened.
            SetQualificationProperties()
            backPanel.Text = GetLastConfirmedQualificationText(qualificationType, lastConfirmation)

            Dim setting = daltaRa.Database.UofW.UofWork.Settings.GetSingle(SETTING_ID)
            ' The setting is only marked as confirmed after a signature succeeds, so a cancelled
            ' or failed sign leaves the button reading "Confirm".
            setting.Value = 1
            daltaRa.Database.UofW.UofWork.Settings.SaveChanges()
            but_confirm.Text = String.Format("Reconfirm {0}", qualificationType)
        End If
        ' The highlight is cleared whether or not the signing succeeded.
        but_confirm.HLState = False
    End Sub

    ''' <summary>
    ''' The form is disposed here as well as closed, so it cannot be shown again after Close.
    ''' </summary>
    Sub CloseForm(sender As Object, e As EventArgs)
        Close()
        Me.Dispose()
    End Sub


End Class

''' <summary>
''' Owner-drawn check box. The box and the tick are placed in sn-scaled units and centred vertically
''' in the control.
''' </summary>
Public Class CustomCheckBox
    Inherits CheckBox

    Public Sub New()
        Font = New Font("Arial", 16)
        Size = New Size(150, 100)
        'Set the backcolor for the CheckBox
        BackColor = Color.DimGray
        ForeColor = Color.AliceBlue

        ' Set the color and size of the CheckBox border
        FlatAppearance.BorderSize = sn(1)
        FlatAppearance.BorderColor = Color.Orange ' Set the border color
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Dim rectBackground = New Rectangle(0, 0, Width, Height)
        Dim bgBrush As SolidBrush = New SolidBrush(Skin.Dialog.DialogMessagePanel)
        Dim brush As SolidBrush = New SolidBrush(Skin.DarkestGray)

        g.FillRectangle(bgBrush, rectBackground)


        Dim checkBoxSize As Integer = sn(24)


        ' The fill starts one unit inside the outline so it does not paint over the orange border.
        Dim rect = New Rectangle(sn(21), (Height - checkBoxSize) \ 2 + sn(1), checkBoxSize, checkBoxSize)
        Dim rectOutline As Rectangle = New Rectangle(sn(20), (Height - checkBoxSize) \ 2, checkBoxSize + sn(1), checkBoxSize + sn(1))
        g.DrawRectangle(Pens.Orange, rectOutline)

        If Checked Then
            g.FillRectangle(brush, rect)
        Else
            g.FillRectangle(brush, rect)
        End If
        brush.Dispose()
        bgBrush.Dispose()

        If Checked Then
            Dim pen As Pen = New Pen(Color.Orange, 4)
            ' The tick has three points: down from the left edge to a low point, then up to the
            ' right. The points are offset from the same vertical centre as the box.
            Dim checkPoints As Point() = {
                New Point(sn(22), (Height - checkBoxSize) \ 2 + sn(12)),
                New Point(sn(28), (Height - checkBoxSize) \ 2 + sn(20)),
                New Point(sn(42), (Height - checkBoxSize) \ 2 + sn(5))
            }
            g.DrawLines(pen, checkPoints)
            pen.Dispose()
        End If

        Dim rectText As Rectangle = New Rectangle(checkBoxSize + 50, 0, Width - checkBoxSize - 5, Height)

        TextRenderer.DrawText(g, Text, Font, rectText, ForeColor, TextFormatFlags.VerticalCenter)
    End Sub
End Class
