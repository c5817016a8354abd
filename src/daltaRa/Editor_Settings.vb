Imports System.Threading.Thread

Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Sampler
Imports daltaRa.PresentationLayer.Models

''' <summary>
''' Works either as a full page through Loadform or as an overlay panel through Loadform_panel.
''' </summary>
Public Class Editor_Settings

    'Settings are saved immediately when changed, regardless of category/group
    '  see class level "settings_Changed"

    Implements Interfaces_VB.iFormDisplay_New

    ''' <summary>
    ''' An upper bound of 8 gives nine elements, indexes 0 to 8.
    ''' </summary>
    Public butMenu(8) As but_SimpleButton
    Private MenuArray(8) As String

    Private pnl As pnl_SimplePanel
    Private MyOwner As Form
    ''' <summary>
    ''' True when loaded with Loadform_panel and False with Loadform. Load and VisibleChanged use it
    ''' to choose how to position the form.
    ''' </summary>
    Private asPanel As Object = False

    Public Shared Event SettingsChanged(ByVal sender As Object)

#Region "new canvas"

    Public Sub Loadform_panel(ByVal sender As Object, Optional ByVal permission As EnumPermission = EnumPermission.view)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        asPanel = True

        Me.Visible = False

        Me.WindowState = FormWindowState.Normal
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None

        Me.Width = frmPageWidth
        Me.Left = 0
        Me.Top = Skin.Background.FramePos_top

        ' Uses the Top just set, so the form fills the page below the frame top.
        Me.Height = frmPageHeight - Top
        Me.BackColor = Skin.FormTransparencyKey
        Me.TransparencyKey = Me.BackColor
        Me.Opacity = 0.5

        ' reminder
        '   since skin.formtrans key is the default form backColor it should NOT
        '   be needed to set the BackColor of the form UNLESS the skin is
        '   black on black, then a setting as above is required.

        pnl = New pnl_SimplePanel
        With pnl
            .Parent = Me
            Set_SimplePanel_New(pnl)
            .ColorFillSolid = Skin.LightGray
            .Width = sn(980)
            .Top = sn(30)
            .Height = Me.Height - .Top * 2
            .Left = (Me.Width / 2) - (.Width / 2)
            .Corners.All = sn(20)
        End With

        Dim BodyTop As Integer = sn(10), BodyPad As Integer = sn(20)
        fLeft = pnl.Left + BodyPad : fwidth = pnl.Width - BodyPad * 2
        fTop = pnl.Top + BodyTop : fheight = pnl.Height - BodyTop * 2

        NumberOfVisibleSettingsButs = 9
        listTop = sn(25)

        Dim fPoint As Point = New Point(fLeft, fTop)
        Dim fSize As Size = New Size(fwidth, fheight)
        Me.Opacity = 0
        Me.SendToBack()
        Me.Visible = False

        ' rep must be set before DrawSettingsEditor, which reads all settings from it.
        rep = SysData.UofW.Settings

        ' The settings list and its buttons must exist before ChangeAllChildSettingsValues runs,
        ' because it looks children up in EditorSettings.ButList.
        DrawSettingsEditor(True)
        EditorSettings.DrawSettingsButtons_2(True, permission, Nothing)
        ' Only this panel variant applies the child setting rules on load. Loadform does not.
        ChangeAllChildSettingsValues()
        ' The panel is resized to fit the editor once it is drawn, so the height set above is only
        ' provisional.
        pnl.Height = pnlSettingsEditor.Height + BodyTop * 2
        pnlSettingsEditor.Visible = True

        RunCommands.ConnectToDaltara(False, False, False, True, True, True)
    End Sub

#End Region

    Public butFunc(2) As but_SimpleButton
    Public but_Func(2) As ButtonProperties
    Public but_exit As but_SimpleButton

    Public Sub Loadform(Optional ByVal permission As EnumPermission = EnumPermission.view)
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, False)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        asPanel = False

        fwidth = sn(600)
        fheight = sn(492)
        fTop = Skin.Background.FramePos_top + sn(20)
        fLeft = (frmPageWidth / 2) - (fwidth / 2)
        listTop = sn(25)
        ListHeight = frmPageHeight - fTop - sn(50)
        NumberOfVisibleSettingsButs = 9

        Dim fPoint As Point = New Point(fLeft, fTop)
        Dim fSize As Size = New Size(fwidth, fheight)
        Me.Opacity = 0
        Me.SendToBack()

        Header_New.SetSize_New(Me, False, True, True, True)

        Me.Visible = False

        DrawHeader_New("System Settings")

        rep = SysData.UofW.Settings

        DrawSettingsEditor(False)
        EditorSettings.DrawSettingsButtons_2(True, permission, Nothing)
        pnlSettingsEditor.Visible = True


        RunCommands.ConnectToDaltara(False, False, False, True, True, True)
    End Sub

    Private Sub DrawHeader_New(ByVal header_Text As String)
        Header_New.DrawPageHeader_New_3(Me, pnlHeader_new, but_back_new, but_help_new, _
                                        but_user_new, but_bat_new, _
                                        but_settings_new)
        Header_New.HeaderText(pnlHeader_new, header_Text)
    End Sub

    Public fwidth As Integer = 0, fheight As Integer = 0, fTop As Integer = 0, fLeft As Integer = 0, listTop As Integer = 0, ListHeight As Integer = 0
    Public NumberOfVisibleSettingsButs As Integer = 5

    Public rep As Database.DbSettingRepository = Nothing

    Private settings_Changed As Object = False

    Private Sub DrawSettingsEditor(Optional ByVal withExitBut As Boolean = False)
        Dim sl As List(Of Database.DbSetting) = rep.GetAll.ToList

        EditorSettings.Init(Me, sl)

        EditorSettings.DrawSettingsEditor(False, withExitBut, False)

    End Sub
    ''' <summary>
    ''' The Test_ values are returned only in workstationLockTests mode.
    ''' </summary>
    Public Enum WorkstationLockEnum
        DongleConnected
        LockSucceeded
        LockCancelled
        Test_PassKeyWasEmpty
        Test_PassKeyIncorrect
        Test_PassKeyCorrect
        Test_LockCancelled
    End Enum
    ''' <summary>
    ''' Loops until one of the Return statements is reached. con decides whether the connection and
    ''' dongle checks run on a pass. It starts False in workstationLockTests mode, so tests go
    ''' straight to the pass key step.
    ''' </summary>
    Public Function ManageWorkstationLock(Optional ByVal testPassKey As String = "", Optional ByVal allowLockWithDongle As Boolean = True) As WorkstationLockEnum
        ' ------ Use this to ONLY Lock or Verify the Software can be Locked. ---------
        '           This can be called from within the Editor_Settings or it can be called from Start_Up
        Dim con As Object = IIf(daltaRa.Common.App.Mode = daltaRa.Common.UnitTestVars.workstationLockTests, False, True)
        Dim attachedWorkstationSerial As String = ""

        Do Until False

            If con Then
                WaitDisplay(Me, True, "Validating connection to daltaRa Workstation...") '<-- Just so it doesn't flash the proceeding message to fast in most cases.
                Sleep(800)

                ' Together with the wait shown above, each pass is delayed by at least 1.6 s
                ' before a result.
                If ForceWorkstationConnection() < 0 Then
                    WaitDisplay(Me, False)
                    ' ------ Return Error Connection if it fails ---------
                    daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Workstation Lock Attempt Error..." & Environment.NewLine & Environment.NewLine & _
                                                                          "An daltaRa Workstation must be connected to perform a Lock." & _
                                                                            Environment.NewLine & "Once attached click 'Retry'." & Environment.NewLine, "Retry|Cancel")
                    If Msg.dialogReply <> Windows.Forms.DialogResult.Retry Then
                        Return WorkstationLockEnum.LockCancelled
                    Else
                        Sleep(500)
                        Continue Do
                    End If
                End If
                WaitDisplay(Me, False)
                attachedWorkstationSerial = daltaRaSampler.Instance.GetInstrumentSerialNumber
                ' ------ End of Connecting to daltaRa Workstation section ---------

                '2.Must NOT have a Dongle attached if required
                If (Not allowLockWithDongle) And attachedWorkstationSerial.Contains("daltaRa VR") = True Then
                    ' ------ Return if Dongle attached as it requires a full dual PC license. ---------
                    daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Workstation Lock Attempt Error..." & Environment.NewLine & Environment.NewLine & _
                                                                          "An daltaRa Workstation is required to Lock." & _
                                                                            Environment.NewLine & "Attach an daltaRa Workstation before retrying." & Environment.NewLine, "Retry|Cancel")
                    If Msg.dialogReply <> Windows.Forms.DialogResult.Retry Then
                        Return WorkstationLockEnum.LockCancelled
                    Else
                        Continue Do
                    End If
                End If
            End If

            '3.Activate Software Lock Procedure if Dongle is connected and allowed to Lock
            If allowLockWithDongle And attachedWorkstationSerial = "daltaRa VR" Then
                daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Information" & Environment.NewLine & Environment.NewLine & _
                                                                     "Software needs to be shutdown to allow correct enabling of the 21 CFR Part 11 Features." & _
                                                                    Environment.NewLine & "You will need to manually restart the software." & Environment.NewLine & _
                                                                    "Click 'Shutdown Software' when you are ready." & _
                                                                    Environment.NewLine, "Shutdown Software")
                Return WorkstationLockEnum.LockSucceeded
            End If

            '4.Activate Software Lock Procedure if Dongle is NOT connected which Locks the PC to the connected workstation
            ' ------ Prompt for Password. ---------
            If daltaRa.Common.App.Mode <> daltaRa.Common.UnitTestVars.workstationLockTests Then Msg.dialogMessage = String.Empty
            Msg.dialogReply = DialogResult.None

            Dim input_form As FrmDialog = New FrmDialog
            Dim input_mssg_str As String = "WORKSTATION LOCK" & Environment.NewLine & Environment.NewLine & _
                                            "Enter the Pass Key for the daltaRa Workstation with Serial " & attachedWorkstationSerial & "." & _
                                             Environment.NewLine & Environment.NewLine & Environment.NewLine & _
                                             "*Note: On successful lock Software will shutdown. You will need to manually restart the software."
            Dim input_exit_buttons_str As String = "Cancel|Lock Workstation To This PC"

            input_form.DisplayMessage(input_mssg_str, input_exit_buttons_str, Nothing, "", -1, -1, True, False, True, "", Nothing, True, True, ContentAlignment.TopCenter)
            input_form.Size = New Size(SystemSettings.frmPageWidth, SystemSettings.frmPageHeight)
            input_form.Dialog.Location = New Point(SystemSettings.frmPageWidth * 0.5! - input_form.Dialog.Width * 0.5!, _
                                             SystemSettings.frmPageHeight * 0.5! - input_form.Dialog.Height * 0.5!)

            'Define the location and dimensions of the TextBox to Draw.
            Dim input_phc_params_location As New Point(input_form.Dialog.Width * 0.2!, input_form.Dialog.Height * 0.4!)
            Dim input_phc_params_dimension As New Size(input_form.Dialog.Width * 0.6!, input_form.Dialog.Height * 0.2!)
            'Configure the TextBox
            input_form.ConfigureTextBox(False, ScrollBars.None, False, True, input_phc_params_location, input_phc_params_dimension, 20, True, FrmDialog.enum_textBox_callback_purpose.SystemWorkstationLock)

            ' In test mode the dialog is never shown, so the reply comes from Msg.dialogMessage as
            ' the test set it.
            If App.Mode <> daltaRa.Common.UnitTestVars.workstationLockTests Then input_form.ShowDialog()

            Dim passwordToLock As String = ""
            ' The reply is the chosen button caption in upper case, as with
            ' goodDisplayString.ToUpper in ButFunc_Click. Cancel or any other reply ends in the
            ' final Else.
            If Msg.dialogMessage = "LOCK WORKSTATION TO THIS PC" Then
                ' ------------ Double-check Workstation is connected ---------------
                '       If for some reason they unplug the workstation then click on Lock, we test again.
                ' ------------------------------------------------------------------
                If Not App.Mode = daltaRa.Common.UnitTestVars.workstationLockTests Then
                    ' The workstation may have been unplugged while the prompt was open, so the
                    ' connection is checked again. Cancel there ends the whole lock.
                    If Not WorkstationConnected() Then Return WorkstationLockEnum.LockCancelled
                End If


                '5.If testing then use testPassKey as the inserted passKey
                con = False

                ' IIf evaluates both arguments, so GetTextFromTextBox is called in test mode too.
                ' The text box must still exist here, which is why cleanup follows this line.
                passwordToLock = IIf(App.Mode = daltaRa.Common.UnitTestVars.workstationLockTests, testPassKey, input_form.GetTextFromTextBox)
                input_form.CleanupTextBox()
                input_form.Dispose()
                input_form = Nothing

                ' Outside test mode, an empty key shows the error and falls through to the next
                ' pass of the loop, which prompts again.
                If passwordToLock = "" Then
                    If Not daltaRa.Common.App.Mode = daltaRa.Common.UnitTestVars.workstationLockTests Then
                        daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Workstation Lock Attempt Error..." & Environment.NewLine & Environment.NewLine & _
                                              "The Pass Key cannot be empty" & Environment.NewLine, "Ok")
                    Else
                        Return WorkstationLockEnum.Test_PassKeyWasEmpty
                    End If
                Else
                    If daltaRa.Common.App.Mode <> daltaRa.Common.UnitTestVars.workstationLockTests Then Msg.dialogMessage = String.Empty
                    Msg.dialogReply = DialogResult.None

                    ' IIf evaluates both arguments, so SysPassword is read in test mode as well.
                    Dim attached_workstation_passkey As String = IIf(App.Mode = daltaRa.Common.UnitTestVars.workstationLockTests, testPassKey, daltaRaSampler.Instance.SysPassword)
                    '   Exit the loop if the proper pass key is provided, otherwise continue the loop unless Cancel was clicked
                    If testPassKey.Contains("|") Then attached_workstation_passkey = testPassKey.Split("|")(1)
                    If attached_workstation_passkey = passwordToLock Then
                        ' Test runs store this fixed serial, since no instrument serial is read in
                        ' that mode.
                        If daltaRa.Common.App.Mode = daltaRa.Common.UnitTestVars.workstationLockTests Then attachedWorkstationSerial = "1000---"
                        ' The password is written before the serial. Each write is committed on
                        ' its own, so a failure between them leaves only the password replaced.
                        Update_WSLock_PASSWORD_SysInfo_Setting(attached_workstation_passkey)
                        Update_WSLock_SERIAL_SysInfo_Setting(attachedWorkstationSerial)

                        If daltaRa.Common.App.Mode = daltaRa.Common.UnitTestVars.workstationLockTests Then Return WorkstationLockEnum.Test_PassKeyCorrect
                        Return WorkstationLockEnum.LockSucceeded
                    ElseIf daltaRa.Common.App.Mode <> daltaRa.Common.UnitTestVars.workstationLockTests Then
                        daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Workstation Lock Attempt Error..." & Environment.NewLine & Environment.NewLine & _
                                                                              "The Pass Key '" & passwordToLock & "' does not match the connected daltaRa Workstation." & _
                                                                                Environment.NewLine & "Ensure you have the correct daltaRa Workstation connected." & _
                                                                                Environment.NewLine & Environment.NewLine & _
                                                                                "Retry or Cancel...", "Retry|Cancel")
                        If Msg.dialogReply = DialogResult.Cancel Then
                            Return WorkstationLockEnum.LockCancelled
                        Else
                            ' Retry turns the connection check back on, so the next pass
                            ' reconnects and reads the serial again before prompting.
                            con = True
                        End If
                    Else
                        Return WorkstationLockEnum.Test_PassKeyIncorrect
                    End If
                End If
                ' ------ End if "LOCK WORKSTATION TO THIS PC" IS THE MESSAGE ---------
            Else
                If daltaRa.Common.App.Mode <> daltaRa.Common.UnitTestVars.workstationLockTests Then
                    Return WorkstationLockEnum.LockCancelled
                Else
                    Return WorkstationLockEnum.Test_LockCancelled
                End If
            End If

        Loop
    End Function

    ''' <summary>
    ''' The record with the fixed ID "WorkstationLock_Password" is replaced rather than edited. The
    ''' old one is deleted and saved before the new one is added, so if the add fails no password
    ''' record remains.
    ''' </summary>
    Public Sub Update_WSLock_PASSWORD_SysInfo_Setting(ByVal newPassword As String)
        Dim sysInfo_Setting_Pw As Database.DbSystemInformation = SysData.UofW.SystemInformation.GetSingle("WorkstationLock_Password", False)
        If IsNothing(sysInfo_Setting_Pw) Then
            sysInfo_Setting_Pw = MakeNewSystemInformationSettingFor_WorkstationPassword(newPassword)
            SysData.UofW.SystemInformation.Add(sysInfo_Setting_Pw)
            SysData.UofW.SystemInformation.SaveChanges()
        Else
            SysData.UofW.SystemInformation.Delete(sysInfo_Setting_Pw)
            SysData.UofW.SystemInformation.SaveChanges()
            sysInfo_Setting_Pw = Nothing

            sysInfo_Setting_Pw = MakeNewSystemInformationSettingFor_WorkstationPassword(newPassword)
            SysData.UofW.SystemInformation.Add(sysInfo_Setting_Pw)
            SysData.UofW.SystemInformation.SaveChanges()
        End If
    End Sub

    Private Function MakeNewSystemInformationSettingFor_WorkstationPassword(ByVal newPassword As String) As Database.DbSystemInformation
        Dim insatntiateSetting As Database.DbSystemInformation = New Database.DbSystemInformation
        insatntiateSetting.ID = "WorkstationLock_Password"
        insatntiateSetting.Name = "daltaRaPassKey"
        insatntiateSetting.Description = "Password from daltaRa Workstation"
        insatntiateSetting.Value = newPassword
        insatntiateSetting.IsVisible = False
        Return insatntiateSetting
    End Function

    ''' <summary>
    ''' Same delete-then-add replacement as the password record, under the ID
    ''' "WorkstationLock_Serial".
    ''' </summary>
    Public Sub Update_WSLock_SERIAL_SysInfo_Setting(ByVal newSerial As String)
        Dim sysInfo_Setting_SN As Database.DbSystemInformation = SysData.UofW.SystemInformation.GetSingle("WorkstationLock_Serial", False)
        If IsNothing(sysInfo_Setting_SN) Then
            sysInfo_Setting_SN = MakeNewSystemInformationSettingFor_WorkstationSerial(newSerial)
            SysData.UofW.SystemInformation.Add(sysInfo_Setting_SN)
            SysData.UofW.SystemInformation.SaveChanges()
        Else
            SysData.UofW.SystemInformation.Delete(sysInfo_Setting_SN)
            SysData.UofW.SystemInformation.SaveChanges()
            sysInfo_Setting_SN = Nothing

            sysInfo_Setting_SN = MakeNewSystemInformationSettingFor_WorkstationSerial(newSerial)
            SysData.UofW.SystemInformation.Add(sysInfo_Setting_SN)
            SysData.UofW.SystemInformation.SaveChanges()
        End If
    End Sub

    Private Function MakeNewSystemInformationSettingFor_WorkstationSerial(ByVal newSerial As String) As Database.DbSystemInformation
        Dim insatntiateSetting As Database.DbSystemInformation = New Database.DbSystemInformation
        insatntiateSetting.ID = "WorkstationLock_Serial"
        insatntiateSetting.Name = "daltaRaSerial"
        insatntiateSetting.Description = "Serial from daltaRa Workstation"
        insatntiateSetting.Value = newSerial
        insatntiateSetting.IsVisible = False
        Return insatntiateSetting
    End Function

    ''' <summary>
    ''' Handles the Yes/No buttons of a bool row. The button Tag is the setting ID, and the parent's
    ''' Text is the setting caption used in the audit entry.
    ''' </summary>
    Public Sub ButFunc_Click(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs)

        Dim par As Control = sender.Parent
        Dim t As String = "0"
        ' Any caption other than "Yes" stores "0".
        If sender.Text = "Yes" Then t = "1"
        Dim s As Database.DbSetting
        ' Every sibling with a different caption is unhighlighted before the pressed one is
        ' highlighted, so only one of the pair stays lit.
        For Each but As but_SimpleButton In par.Controls
            If but.Text <> sender.Text Then but.HLState = False
        Next
        sender.HLState = True

        s = SysData.UofW.Settings.GetSingle(sender.Tag.ToString)

        ' An unchanged value is neither saved nor audited.
        If s.Value = t Then Exit Sub

        Dim goodDisplayString As String = "Yes, I confirm my changes"

        If sender.Tag.ToString.Equals("21_CFR_Part_11_Features") Then
            Manage_21_CFR_Setting_State(s, t, par.Text)

            ' With t = "0", the routine above returns only when a real lock exists, so disabling
            ' is refused here and nothing is saved.
            If t = "0" Then
                Msg.dialogMessage = String.Empty
                FrmDialog.DisplayMessage("The 21 CFR Part 11 Setting can NOT be disabled as it will violate the requirements of the 21 CFR Part 11.", "OK", Me)
                FrmDialog.ShowDialog(Me)
                EditorSettings.CloseForm(Nothing, Nothing)
                Exit Sub
            Else
                Msg.dialogMessage = String.Empty
                FrmDialog.DisplayMessage("FDA 21 CFR Part 11 Setting. " & Environment.NewLine & _
                                                    "If this Setting is enabled it will automatically enable all the features required to comply with the 21 CFR Part 11. " & _
                                                    Environment.NewLine & Environment.NewLine & _
                                                    "Once enabled it can NOT be disabled as it will violate the requirements of the 21 CFR Part 11. " & Environment.NewLine & Environment.NewLine & _
                                                    "This will SHUTDOWN the daltaRa Software, so a manual re-start is required. " & Environment.NewLine & _
                                                    "Please make sure you have saved all your pending changes as any unsaved changes will be lost. " & Environment.NewLine & Environment.NewLine & _
                                                    "Do you confirm you want to activate " & s.Name & "?", goodDisplayString & "|Cancel", Me)
                FrmDialog.ShowDialog(Me)
                If Msg.dialogMessage = goodDisplayString.ToUpper Then
                    Msg.dialogReply = DialogResult.None
                    FrmDialog.DisplayMessage("Are you sure you want to activate " & s.Name & "?", "Yes|No, Cancel", Me)
                    FrmDialog.ShowDialog(Me)
                    If Msg.dialogReply = DialogResult.Yes Then
                        ' The default allowLockWithDongle = True lets a dongle complete the lock
                        ' here, unlike at startup.
                        Dim wsLock_message As WorkstationLockEnum = ManageWorkstationLock()
                        ' Only LockCancelled stops here. Every other result, including the test
                        ' values, goes on to save the setting and shut down.
                        If wsLock_message = WorkstationLockEnum.LockCancelled Then
                            EditorSettings.CloseForm(Nothing, Nothing)
                            Exit Sub
                        End If

                        ' The setting is saved only after ManageWorkstationLock has written the
                        ' lock records, so a cancelled lock leaves it unchanged.
                        s.Value = t
                        SysData.UofW.Settings.SaveChanges()
                        ChangeAllChildSettingsValues()
                        settings_Changed = True
                        AuditTrailsModel.ReportAction("Edit Record", "Settings", EnumAuditEventLabel.SettingChanged.ToString, par.Text, sender.Text)

                        ' In demo mode the success message is skipped, but the process still
                        ' exits.
                        If daltaRa.Common.Mode.IsDemo = False Then
                            daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Lock Successful!" & Environment.NewLine & Environment.NewLine & _
                                                            "This PC is now Locked to daltaRa Workstation " & daltaRaSampler.Instance.GetInstrumentSerialNumber & "." & _
                                                             Environment.NewLine & "Click 'Exit Software' when you are ready to exit and manually restart...", "Exit Software")
                        End If
                        ' Environment.Exit ends the process at once without closing the form
                        ' normally, so SettingsChanged is not raised on this path.
                        System.Environment.Exit(0)
                    Else
                        EditorSettings.CloseForm(Nothing, Nothing)
                        Exit Sub
                    End If
                Else
                    EditorSettings.CloseForm(Nothing, Nothing)
                    Exit Sub
                End If
            End If
        ElseIf sender.Tag.ToString.Equals("User_Accounts_Access_Levels") Then
            Dim toggleState As String
            If t = "1" Then
                toggleState = "activate"
            Else
                toggleState = "deactivate"
            End If
            Msg.dialogMessage = String.Empty
            FrmDialog.DisplayMessage(s.Name & " Setting. " & Environment.NewLine & Environment.NewLine & _
                                     "To " & toggleState & " the daltaRa Software will automatically SHUTDOWN and a manual re-start is required. " & Environment.NewLine & _
                                     "Please make sure you have saved all your pending changes as any unsaved changes will be lost. " & Environment.NewLine & _
                                     Environment.NewLine & "Do you confirm you want to " & toggleState & " " & s.Name & "?", goodDisplayString & "|Cancel", Me)
            FrmDialog.ShowDialog(Me)
            If Msg.dialogMessage = goodDisplayString.ToUpper Then
                Msg.dialogReply = DialogResult.None
                FrmDialog.DisplayMessage("Are you sure you want to " & toggleState & " " & s.Name & "?", "Yes|No, Cancel", Me)
                FrmDialog.ShowDialog(Me)
                If Msg.dialogReply = DialogResult.Yes Then
                    s.Value = t
                    SysData.UofW.Settings.SaveChanges()
                    ChangeAllChildSettingsValues()
                    settings_Changed = True
                    AuditTrailsModel.ReportAction("Edit Record", "Settings", EnumAuditEventLabel.SettingChanged.ToString, par.Text, sender.Text)

                    System.Environment.Exit(0)
                Else
                    EditorSettings.CloseForm(Nothing, Nothing)
                    Exit Sub
                End If
            Else
                EditorSettings.CloseForm(Nothing, Nothing)
                Exit Sub
            End If
        Else
            ' Ordinary yes/no settings are saved at once. The dependent children are then updated
            ' and the change is audited with the setting caption and the chosen button text.
            s.Value = t
            SysData.UofW.Settings.SaveChanges()
            ChangeAllChildSettingsValues()
            settings_Changed = True
            AuditTrailsModel.ReportAction("Edit Record", "Settings", EnumAuditEventLabel.SettingChanged.ToString, par.Text, sender.Text)
        End If
    End Sub

    Private Sub Manage_21_CFR_Setting_State(ByRef cfr_setting As Database.DbSetting, ByVal newValue As String, ByVal audit_arguments As String)
        Dim sys_info_wslock_pw As Database.DbSystemInformation
        sys_info_wslock_pw = SysData.UofW.SystemInformation.GetSingle("WorkstationLock_Password")

        ' The result of this connection attempt is ignored and the record is not read again, so
        ' this call does not change the decision below.
        If IsNothing(sys_info_wslock_pw) Then ForceWorkstationConnection()
        Dim lockOnceActivated_isTrue As Boolean
        ' A password record holding "!" was written when the startup lock was cancelled, so it
        ' counts as not locked, the same as having no record at all.
        lockOnceActivated_isTrue = Not IsNothing(sys_info_wslock_pw) AndAlso sys_info_wslock_pw.Value <> "!" ' <-- "!" would be if skipped the Locking procedure.
        ' With no real lock recorded, turning the feature on returns here unchanged, and the
        ' caller goes on to the confirmation and lock steps.
        If Not lockOnceActivated_isTrue And newValue = "1" Then Exit Sub

        ' Reached only when turning the feature off with no real lock. The three related settings
        ' are cleared together and the process exits, so the caller never resumes.
        If Not lockOnceActivated_isTrue Then
            '   Set the new value for all the 21 CFR related settings
            '           a.  This Setting (Activate 21 CRF Features)
            '           b.  User_Accounts_Access_Level Setting
            '           c.  Qualification_Checks Setting
            cfr_setting.Value = newValue

            Dim UsrAccLevels_Setting As Database.DbSetting = SysData.UofW.Settings.GetSingle("User_Accounts_Access_Levels")
            UsrAccLevels_Setting.Value = newValue

            Dim QualChecks_Setting As Database.DbSetting = Database.UofW.UofWork.Settings.GetSingle("Qualification_Checks")
            QualChecks_Setting.Value = newValue

            SysData.UofW.Settings.SaveChanges()

            'Shut Down Software Message
            daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("21 CFR Part 11 Setting Change..." & Environment.NewLine & Environment.NewLine & _
                                                                  "When the 21 CFR Part 11 setting has changed a manual restart of the software is required." & Environment.NewLine & _
                                                                "Click 'Exit Software' when you are ready to exit and manually restart..." & Environment.NewLine, "Exit Software")
            EditorSettings.CloseForm(Nothing, Nothing)
            settings_Changed = True
            ' The audit entry is written after the form closes and just before the process exits,
            ' with "Yes" or "No" derived from newValue.
            AuditTrailsModel.ReportAction("Edit Record", "Settings", EnumAuditEventLabel.SettingChanged.ToString, audit_arguments, IIf(newValue = "0", "No", "Yes"))
            System.Environment.Exit(0)
        End If
    End Sub

    ''' <summary>
    ''' Loops until the instrument is connected or Cancel is chosen. In demo mode the instrument
    ''' never counts as connected, so only Cancel leaves the loop.
    ''' </summary>
    Public Function WorkstationConnected() As Boolean
        Dim workstationConnectable As Boolean = False
        Dim Con As Boolean = False
        Do Until False

            ForceWorkstationConnection()
            Con = daltaRaSampler.Instance.IsConnected And Not (daltaRa.Common.Mode.IsDemo)

            If Not Con Then
                daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Lock Attempt - daltaRa Workstation Not Found!" & Environment.NewLine & Environment.NewLine & _
                                                                          "Attach the daltaRa Workstation to this PC then try again." & Environment.NewLine, "Retry|Cancel")
                ' Both the reply and the message text are checked for Cancel. Any other answer
                ' retries.
                If Msg.dialogReply = DialogResult.Cancel Or Msg.dialogMessage = "Cancel" Then Exit Do

            Else
                workstationConnectable = True
                Exit Do

            End If
        Loop
        'Return True if connectable, to allow trying to Lock to it
        Return workstationConnectable
    End Function

    ''' <summary>
    ''' Callers treat a negative return as a failed connection. The 800 ms pause runs before every
    ''' attempt, even when the instrument is already connected.
    ''' </summary>
    Public Function ForceWorkstationConnection() As Integer
        WaitDisplay(Me, True, "Establishing a connection to daltaRa Workstation...") '<-- Just so it doesn't flash the proceeding message to fast in most cases.
        Sleep(800)
        Dim connectReturnValue As Integer = daltaRaSampler.Instance.Connect(False, False, True)
        WaitDisplay(Me, False)
        Return connectReturnValue
    End Function

    ''' <summary>
    ''' Startup disallows the dongle, so only a workstation and its pass key can complete the lock.
    ''' Both outcomes end the process, so this never returns to its caller.
    ''' </summary>
    Public Sub ManageWorkstationLockFromStartup()
        daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Workstation Lock Required" & _
                                               Environment.NewLine & Environment.NewLine & _
                                                 "This version requires your PC to be Locked to an daltaRa Workstation." & _
                                                 Environment.NewLine & "You will need your Workstation 'Pass Key' that was provided upon purchase." & _
                                                 Environment.NewLine & Environment.NewLine & _
                                                 "Click 'Continue' when you are ready to begin the Locking process...", "Continue")
        Dim wsLock_message As WorkstationLockEnum = ManageWorkstationLock(, False)

        ' Only LockCancelled counts as failure. Any other result is reported as a successful lock.
        If wsLock_message = WorkstationLockEnum.LockCancelled Then
            '   Update System Information DB with a special code so the cancelled lock is recognizable later
            '   then exit the application
            Update_WSLock_PASSWORD_SysInfo_Setting("!")
            Update_WSLock_SERIAL_SysInfo_Setting("!")

            daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Workstation Lock Cancelled" & Environment.NewLine & Environment.NewLine & _
                                                                  "This version requires your PC to be Locked to an daltaRa Workstation." & Environment.NewLine & _
                                                                    "Please ensure your daltaRa Workstation is connected before restarting." & Environment.NewLine & _
                                                                    "A Manual restart will be required." & Environment.NewLine & Environment.NewLine & _
                                                                    "Click 'Exit Software' to shutdown software..", "Exit Software")

            System.Environment.Exit(0)
        End If

        daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Lock Successful!" & Environment.NewLine & Environment.NewLine & _
                                                                "This PC is now Locked to daltaRa Workstation " & daltaRaSampler.Instance.GetInstrumentSerialNumber & "." & _
                                                                Environment.NewLine & "Click 'Exit Software' when you are ready to exit and manually restart...", "Exit Software")

        System.Environment.Exit(0)
    End Sub

    ''' <summary>
    ''' For each parent setting, the child values for its current Yes or No are applied. Parents
    ''' missing from the database are skipped. Only the final call saves, so the child changes from
    ''' every parent reach the database in one save.
    ''' </summary>
    Public Sub ChangeAllChildSettingsValues()
        ' Steps to determine Child Setting Values When a Parent Setting is Changed
        '   1.  Loop through all Parent Setting IDs that have child settings
        '   2.  With the current Value for the Parent Setting (Yes/No) apply the matching Child Setting Values
        For Each parentSetID As String In SettingsDependencies.Dependencies.SettingsWithChildSettings.Keys
            Dim prntSet As Database.DbSetting
            prntSet = SysData.UofW.Settings.GetSingle(parentSetID)
            If prntSet Is Nothing Then Continue For
            Dim childSettingDictionary As Dictionary(Of String, SettingsDependencies.ChildSettingValue)
            If prntSet.BoolValue Then
                childSettingDictionary = SettingsDependencies.Dependencies.SettingsWithChildSettings(prntSet.SettingID).ChildSettingValueWhenYES  ' Since TRUE condition of the Parent Setting
            Else 'Bool value is false so look at dictionary with Value __When_No_
                childSettingDictionary = SettingsDependencies.Dependencies.SettingsWithChildSettings(prntSet.SettingID).ChildSettingValueWhenNO
            End If
            'Key = childSettingID, Value = ChildSettingValue. Loop to Apply the Values
            For Each childSettingID As String In childSettingDictionary.Keys
                ChangeChildSettingValue(prntSet.SettingID, childSettingID, childSettingDictionary(childSettingID))
            Next
            'End of processing all Child Settings for this Parent Setting Value
        Next
        'ONLY SAVE CHANGES GLOBALLY AT THIS POINT
        SysData.UofW.Settings.SaveChanges()
    End Sub
    Private Sub ChangeChildSettingValue(ByVal parentSettingID As String, ByVal childSettingID As String, ByVal childSettingValue As SettingsDependencies.ChildSettingValue)
        'retrieve the desired setting DbSetting object from the Data layer
        Dim setting As Database.DbSetting = SysData.UofW.Settings.GetSingle(childSettingID)
        ' A child with no database row or no list button is skipped entirely, so its stored value
        ' is not changed either.
        If IsNothing(setting) Then Exit Sub

        'get the ListButton of the child setting
        Dim feb As but_ListButton = EditorSettings.ButList.SingleOrDefault(Function(x) x.Tag = childSettingID)
        If IsNothing(feb) Then Exit Sub

        'lock or unlock child setting from being interacted with
        If childSettingValue.Locked Then
            feb.Enabled = False
            'save a reference to the parent setting that locked this child
            feb.Aux2Text = parentSettingID
        Else
            'only unlock if not locked by another parent setting
            If feb.Aux2Text = "" OrElse feb.Aux2Text = parentSettingID Then
                feb.Enabled = True
                feb.Aux2Text = ""
            End If
        End If

        ' For a non-bool child, InvertCurrent only repaints the row. The Yes/No handling below
        ' assumes a bool row.
        If childSettingValue.ValueEffectType = SettingsDependencies.ChildSettingValueEffectType.InvertCurrent AndAlso setting.EditType.ToUpper <> "BOOL" Then
            feb.Update()
        Else
            'display the yes/no buttons and update them accordingly
            Dim ybut As but_SimpleButton = CType(feb.Controls(0), but_SimpleButton)
            Dim nbut As but_SimpleButton = CType(feb.Controls(1), but_SimpleButton)
            ' A locked child hides its Yes/No buttons so it cannot be toggled.
            If feb.Enabled Then
                ybut.Visible = True
                nbut.Visible = True
            Else
                ybut.Visible = False
                nbut.Visible = False
            End If
            'set the bool value of the setting object
            If childSettingValue.ValueEffectType = SettingsDependencies.ChildSettingValueEffectType.Set_True Then
                setting.Value = "1"
                feb.AuxText = "Yes"
                ybut.HLState = True
                nbut.HLState = False
            ElseIf childSettingValue.ValueEffectType = SettingsDependencies.ChildSettingValueEffectType.Set_False Then
                setting.Value = "0"
                feb.AuxText = "No"
                ybut.HLState = False
                nbut.HLState = True
            ElseIf childSettingValue.ValueEffectType = SettingsDependencies.ChildSettingValueEffectType.InvertCurrent Then
                If setting.BoolValue Then
                    feb.AuxText = "Yes"
                Else
                    feb.AuxText = "No"
                End If

            End If
            feb.Update()
            ybut.Update()
            nbut.Update()
        End If

    End Sub

    ''' <summary>
    ''' initTxt is empty, so any non-empty entry is saved, even one equal to the current value. An
    ''' empty entry saves nothing.
    ''' </summary>
    Public Sub ConfirmEdit_Click(ByVal sender As but_ListButton, ByVal e As System.EventArgs)
        sender.HLState = True
        Dim promptText As String = sender.Text, mssgTxt As String = "", initTxt As String = "", valTxt As String = initTxt

        KB_Alpha.Display(Me, Nothing, True, promptText, mssgTxt, Declarations.KB_Enter.Confirm, "Enter")
        KB_Alpha.ShowDialog(Me)

        sender.HLState = False

        If Msg.dialogMessage <> "" And Msg.dialogMessage <> initTxt Then
            sender.AuxText = Msg.dialogMessage
            Dim s As Database.DbSetting = rep.GetSingle(sender.Tag.ToString)
            s.Value = Msg.dialogMessage
            AuditTrailsModel.ReportAction("Edit Record", "Settings", EnumAuditEventLabel.SettingChanged.ToString, sender.Text, s.Value)
            rep.SaveChanges()
            s = Nothing
            settings_Changed = True
        End If

    End Sub

    Public Sub AlphaEdit_Click(ByVal sender As but_ListButton, ByVal e As System.EventArgs)
        sender.HLState = True
        Dim promptText As String = sender.Text, mssgTxt As String = sender.AuxText, initTxt As String = "", valTxt As String = initTxt
        ' Worked value: "nvarchar(100)" splits to "100)", trims to "100", and 100 - 1 gives a
        ' maximum of 99 characters.
        Dim maxLen As Integer = Convert.ToInt32("nvarchar(100)".Split("("c)(1).Trim(")"c) - 1)

        KB_Alpha.Display(Me, sender, True, promptText, mssgTxt, Declarations.KB_Enter.AlphaEntry, "Enter", , maxLen, True)
        KB_Alpha.ShowDialog(Me)

        sender.HLState = False

        ' The entry is compared with the current text, so an unchanged or empty entry is neither
        ' saved nor audited.
        If Msg.dialogMessage <> "" And Msg.dialogMessage <> mssgTxt Then
            sender.AuxText = Msg.dialogMessage
            Dim s As Database.DbSetting = rep.GetSingle(sender.Tag.ToString)
            s.Value = Msg.dialogMessage
            AuditTrailsModel.ReportAction("Edit Record", "Settings", EnumAuditEventLabel.SettingChanged.ToString, sender.Text, s.Value)
            rep.SaveChanges()
            s = Nothing
            settings_Changed = True
        End If

    End Sub

    Public Sub NumericEdit_Click(ByVal sender As but_ListButton, ByVal e As System.EventArgs)
        sender.HLState = True
        Dim s As Database.DbSetting = rep.GetSingle(sender.Tag.ToString), promptText As String = sender.Text, mssgTxt As String = sender.AuxText
        Dim recordedRange As String
        ' Both bounds are needed for a range hint. For example, Low "5" and High "50" give "5 -
        ' 50". If either is empty, no range is shown.
        If s.Low <> "" And s.High <> "" Then recordedRange = String.Format("{0} - {1}", s.Low, s.High) _
        Else recordedRange = ""
        Dim primaryInstruction As String = "", secondaryInstruction As String = ""

        KB_Numeric.Display(Me, Nothing, True, promptText, mssgTxt, recordedRange, primaryInstruction, daltaRa.Common.EnumDataType.Numeric, Declarations.eEntryMode.FromBottom, False, , , , , True)
        KB_Numeric.ShowDialog(Me)

        sender.HLState = False

        If Msg.dialogMessage <> "" And Msg.dialogMessage <> mssgTxt Then
            sender.AuxText = Msg.dialogMessage
            s.Value = Msg.dialogMessage
            AuditTrailsModel.ReportAction("Edit Record", "Settings", EnumAuditEventLabel.SettingChanged.ToString, sender.Text, s.Value)
            rep.SaveChanges()
            s = Nothing
            settings_Changed = True
        End If

    End Sub

    Public Sub ScrollMouse(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        ' Halving slows the scroll. For example, a wheel notch with Delta 120 scrolls by 60.
        Dim scrollDelta As Integer = CInt(e.Delta / 2)
        SysTools.DoScrollGesture(sender, NumberOfSettingsButs + 1, NumberOfVisibleSettingsButs, _
                                 EditorSettings.pnlListscroll, EditorSettings.scrollholder, _
                                 EditorSettings.ListUpArrow, EditorSettings.ListDownArrow, scrollDelta)
    End Sub

    Public Sub ListEdit_Click(ByVal sender As but_ListButton, ByVal e As System.EventArgs)
        sender.HLState = True
        Try
            Dim selectedValue As String = String.Empty
            Dim promptText As String = sender.Text
            Dim mssgTxt As String = sender.AuxText
            If sender(0) IsNot Nothing Then
                ' The options come from one comma-separated string. "A,B,C" gives three items, and
                ' any spaces stay part of the item text.
                Dim listItems As List(Of String) = Split(sender(0).ToString, ",").ToList
                Dim ddList As New DropDownList
                With ddList
                    .ListItems = listItems
                    .Selection = mssgTxt
                    .VisibleButtons = 3
                    .ButHeight = sn(40)
                    .HeaderText = String.Empty
                    .ExitButtons = "Exit"
                    .FuncButWidthPercent = 40
                    .SelectType = DropDownList.SelectionType.SelectAndExit
                    .ExitButtonsPos = Declarations.ButtonDirection.Right
                    .ExitButtonsTopGutter = sn(15)
                    .LoadForm(Me, CInt(sender.Width * 0.7), sender, DropDownList.ListVPos.Bottom, DropDownList.ListHPos.Right, "", False)
                    ' Cleared before the list opens, so a reply left over from an earlier dialog
                    ' is not taken as a selection.
                    Msg.dialogMessage = String.Empty
                    .ShowDialog(Me)
                    sender.HLState = False
                    If Msg.dialogMessage <> String.Empty And Msg.dialogMessage <> mssgTxt Then
                        ' A selection arrives as "Select|value". Any other first part saves
                        ' nothing.
                        If SysTools.GetSplit(0, Msg.dialogMessage, "|", False) = "Select" Then
                            selectedValue = SysTools.GetSplit(1, Msg.dialogMessage, "|", False)
                            sender.AuxText = selectedValue
                            Dim s As Database.DbSetting = rep.GetSingle(sender.Tag.ToString)
                            s.Value = selectedValue
                            AuditTrailsModel.ReportAction("Edit Record", "Settings", EnumAuditEventLabel.SettingChanged.ToString, sender.Text, s.Value)
                            rep.SaveChanges()
                            s = Nothing
                            settings_Changed = True
                        End If
                    End If
                End With
            End If
        Catch ex As Exception
            sender.HLState = False
            daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Setting Change Error..." & Environment.NewLine & Environment.NewLine & _
                                                                  "The setting could not be changed." & Environment.NewLine & ex.Message & Environment.NewLine, "Ok")
        End Try
    End Sub

    Private Enum eMenuButs
        ToolRelease = 0
    End Enum

#Region "Main List Buts Scroll Up Dwn Buts Location"

    Public NumberOfSettingsButs As Integer = 0, ListTopBut As Integer = 0, butHeight As Integer = Page_Menus_New.sbheight + sn(6)

    Public ButList As List(Of but_ListButton)
    Public spacer As Integer = sn(6)

#End Region

#Region "New Controls"
    Private pnlHeader_new As pnl_SimplePanel = New pnl_SimplePanel, Logo_new As pnl_SimplePanel = New pnl_SimplePanel
    Public but_back_new As but_IndentedRound = New but_IndentedRound, but_help_new As but_SimpleButton = New but_SimpleButton, _
                        but_user_new As but_SimpleButton = New but_SimpleButton, _
                        but_bat_new As but_SimpleButton = New but_SimpleButton, _
                        but_settings_new As but_SimpleButton = New but_SimpleButton
    Public pnlSettingsEditor As pnl_SimplePanel
    Public backPanel As pnl_SimplePanel
    Public scrollholder As pnl_SimplePanel, pnlListscroll As pnl_SimplePanel

    Public ListUpArrow As but_IndentedRound, ListDownArrow As but_IndentedRound

#End Region

#Region "Event Handlers"

    Private Sub SystemSettings_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
    End Sub

    ''' <summary>
    ''' The shared event fires once on close, and only if a setting was changed while the form was
    ''' open.
    ''' </summary>
    Private Sub Editor_Settings_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If settings_Changed Then RaiseEvent SettingsChanged(Me)
    End Sub

    Private Sub SystemSettings_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' In panel mode the form is pinned to the frame top at the left edge. In full-form mode,
        ' SysTools.SetPos positions it when it becomes visible.
        If asPanel Then
            Me.Top = Skin.Background.FramePos_top
            Me.Left = 0
        End If

        Me.Show()
        Transition.fade_in(Me)

        PageMenu = "System Settings"
        Header_New.ShowPageHelp(PageMenu)
    End Sub

    Private Sub SystemSettings_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Me.Visible And Not asPanel Then SysTools.SetPos(Me)
    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click
        AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.NavigateAway.ToString) '<-- Audit Trails "Leaves Page 'System Settings'"

        'Things Done before ExitForm
        SystemSettings.UpdateCommonSettings()

        Msg.dialogMessage = ""

        Me.Close()
        Me.Dispose()
    End Sub

#End Region

    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New

    End Sub

End Class
