Imports daltaRa.PresentationLayer.Models

''' <summary>
''' The Options menu of the page header: a list of options under the Options button, as the User
''' button's list (LogIn). Settings opens the system settings over the page (Editor_Settings, which
''' leads on to the qualification checks); Connect to daltaRa connects to the instrument.
''' </summary>
Public Class Menu_Settings
    Inherits System.Windows.Forms.Form

    Private pnlBase As pnl_SimplePanel
    Private but_list() As but_ListButton

    ''' <summary>
    ''' The see-through page-size form with the list under sender, the header's Options button.
    ''' </summary>
    Public Sub Loadform(ByVal sender As Object)
        Dim OptionList As String() = {"Settings", "Connect to daltaRa", "Close"}
        Dim OptionAuth As EnumPermission() = {EnumPermission.None, EnumPermission.None, EnumPermission.None}

        Me.Controls.Clear()
        Me.FormBorderStyle = FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.Manual
        Me.BackColor = Skin.FormTransparencyKey
        Me.TransparencyKey = Me.BackColor
        Me.Bounds = New Rectangle(0, 0, SystemSettings.frmPageWidth, SystemSettings.frmPageHeight)

        pnlBase = New pnl_SimplePanel
        With pnlBase
            .Parent = Me
            Set_Dialog_New(pnlBase)
            .Width = sn(300)
            .Left = Math.Max(0, sender.Left + sender.Width - .Width)
            .Top = sender.Top + sender.Height + sn(5)
        End With

        ReDim but_list(OptionList.Count - 1)
        For i As Integer = 0 To OptionList.Count - 1
            but_list(i) = New but_ListButton
            With but_list(i)
                .Parent = pnlBase
                .Height = sn(40)
                Set_SimpleListButton_New(but_list(i), but_ListButton.eStyle.Button)
                .Top = If(i = 0, sn(20), but_list(i - 1).Top + but_list(i - 1).Height + sn(8))
                .Left = sn(20)
                .Width = pnlBase.Width - .Left * 2
                .Text = OptionList(i)
                .Tag = OptionList(i)
                .AuthTask = OptionAuth(i)
                .HelpIndex = "Options|" & OptionList(i)
                AddHandler .ButCLick, AddressOf ButOption_Click
            End With
        Next
        pnlBase.Height = but_list(OptionList.Count - 1).Bottom + sn(20)
    End Sub

    ''' <summary>
    ''' The menu closes first; the option then runs over the page it was opened on.
    ''' </summary>
    Private Sub ButOption_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim tag As String = CStr(sender.Tag)
        AuditTrailsModel.ReportAction(EnumAuditEventType.Navigate, , EnumAuditEventLabel.SelectOptionFromList.ToString, "Options", tag)
        Me.Hide()

        Select Case tag
            Case "Settings"
                Editor_Settings.Loadform_panel(Me, EnumPermission.Edit_Settings)
                Editor_Settings.ShowDialog()
            Case "Connect to daltaRa"
                RunCommands.DisplayComms()
        End Select

        Me.Close()
        Me.Dispose()
    End Sub

End Class
