Imports System.IO
Imports System.ComponentModel
Imports System.Reflection
Imports daltaRa.Common.Msg
Imports daltaRa.Common
Imports daltaRa.Common.WF_RUN_TIME
Imports daltaRa.Common.AppGlobals
Imports daltaRa.Common.TaskData
Imports daltaRa.Common.SysTool
Imports daltaRa.Common.daltaRaSpecialFolders
Imports daltaRa.Data
Imports daltaRa.Sampler
Imports daltaRa.Commands

Imports daltaRa.PresentationLayer.Models
Imports Interfaces_VB
Imports daltaRa.Workflow
Imports daltaRa.Presentation

Imports daltaRa.ApplicationLayer.Import
Imports daltaRa.BusinessLayer.Import
Imports System.Windows.Forms
Imports daltaRa.Database

Public Class Main
    Implements iFormDisplay_New


    Dim loading As Boolean = False
    Dim but_help As Help_Button


#Region "Form Variables"

#Region "Object and Control Variables"
    ''' <summary>
    ''' A bound of 5 gives six elements, but only indices 0 to 2 are filled.
    ''' </summary>
    Dim but_Main(5) As but_SimpleButton
    Dim lbl_main(5) As pnl_SimplePanel
    Dim But_SubMenu(2) As but_SimpleButton
    Dim But_SubSubMenu(3) As but_SimpleButton


    Private SubMenu_Gutter As Integer = 0
    Private SubSubMenu_Gutter As Integer = 0

    Private MenuPage As pnl_SimplePanel


    Dim startingX As Integer
    Dim startingY As Integer
    Dim EndingX(3) As Integer
    Dim EndingY As Integer
    Dim MoveDist(3) As Integer
    Dim MoveDistY As Integer

    ''' <summary>
    ''' Indexed by main menu position: 0 Workflow, 1 Resources, 2 System. Each text is also the Tag
    ''' that MainMenu_Click matches on.
    ''' </summary>
    Dim MainText(2) As String
    Dim MainMenuImage(2) As Bitmap
    Dim MainHelpIndex(2) As String
    Dim MainAuthLevel(2) As EnumPermission
    Dim MainHlstyle(2) As but_SimpleButton.eHLStyle

    ''' <summary>
    ''' Indexed as (main menu, sub slot). These texts double as button Tags and as the Case labels
    ''' in SubMenu_Click.
    ''' </summary>
    Dim SubText(2, 2) As String
    Dim SubMenuImage(2, 2) As Bitmap
    Dim SubHelpIndex(2, 2) As String
    Dim SubAuthLevel(2, 2) As EnumPermission
    Dim SubHlstyle(2, 2) As but_SimpleButton.eHLStyle

    ''' <summary>
    ''' The first index is the System sub menu position (0 Service, 1 Records, 2 Administration),
    ''' not a main menu index. The second index is one of four button slots. An empty text hides
    ''' that slot.
    ''' </summary>
    Dim SubSubText(3, 3) As String
    Dim SubSubMenuImage(3, 3) As Bitmap
    Dim SubSubHelpIndex(3, 3) As String
    Dim SubSubAuthLevel(3, 3) As EnumPermission
    Dim SubSubHlstyle(3, 3) As but_SimpleButton.eHLStyle

    Public pnlWait As but_Button
    Public pnlCommsType As but_Button = Nothing

    Private butWidth As Integer = 0
    Private butHeight As Integer = 0
    Private lblHeight As Integer = 0
    Private xpos As Integer = 0

    Public Header_new As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton
#End Region

#Region "Controller and Enum Variables"
    ''' <summary>
    ''' These values match the main menu indices passed to SetSubMenu.
    ''' </summary>
    Private Enum EnumSubMenu
        None = -1
        Workflow = 0
        Resources = 1
        System = 2
    End Enum

    ''' <summary>
    ''' A value of -1 means no menu is open. DisplaySubmenu and DisplaySubSubmenu compare against
    ''' these to toggle.
    ''' </summary>
    Public ActiveMenu As Integer = -1
    Dim ActiveSubMenu As Integer = -1
    Dim AvtiveSubSubMenu As Integer = -1

    Dim butAbout_new As New but_IndentedRound


    Dim Line_V As but_Button
    Dim Line_H As but_Button
    Dim AnimReady As Boolean = False
    Dim MenuSelection As String
    Dim SubMenuSelection As String

    Dim RecoveredWorkFlowFound As IO.FileInfo = Nothing

#End Region
#End Region

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region "Form Functions"
    ''' <summary>
    ''' userMenuRestricted is False only while this form is active; Deactivate sets it back to True.
    ''' </summary>
    Sub Main_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AppGlobals.userMenuRestricted = False
        but_back_new.AuxText = "Exit"
        Me.Refresh()
        Try
            AppGlobals.ActiveForm = Me
            Graphics_Interpreter.Active_Form = Me
        Catch ex As Exception
            Debug.WriteDebugInfo("Problem with Main - setting Active_Form")
        End Try
    End Sub

    Sub Main_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        userMenuRestricted = True
    End Sub

    Private Sub Main_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Writes all three DWORD values under the Windows Update AU policy key in HKLM, which needs
    ''' write access to HKLM. OpenSubKey returns Nothing when the key is missing, so the first
    ''' SetValue then throws and the repair-and-retry path runs. The retry happens once. A second
    ''' failure is only written to the console and debug log, and the method never throws. The ByRef
    ''' arguments are not changed.
    ''' </summary>
    Private Sub SetAutomaticUpdatesRegistryKeys(ByRef NoAutoUpdate As Integer, ByRef AUOptions As Integer, ByRef NoAutoRebootWithLoggedOnUsers As Integer)
        Dim localMachineRegKey As Object
        localMachineRegKey = Nothing
        Try
            'Set HKLM\Software\Policies\Microsoft\Windows\Windows Update\NoAutoUpdate = dword:1 - Disable Auto Updates
            'NoAutoUpdate (REG_DWORD) – set 0 to enable and 1 to disable Automatic Updates
            'Set HKLM\Software\Policies\Microsoft\Windows\Windows Update\AU\AUOptions = dword:2 - Check for updates but let me choose whether to download and install them.
            'AUOptions (REG_DWORD) – set 2 to alert before download and install updates (enabled)
            'Set HKLM\Software\Policies\Microsoft\Windows\Windows Update\AU\NoAutoRebootWithLoggedOnUsers = dword:1  - Disable "Automatically Restart" option after installation of automatic updates
            'NoAutoRebootWithLoggedOnUsers (REG_DWORD) – set 1 to disable automatic restart for Automatic Updates
            localMachineRegKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Policies\Microsoft\Windows\WindowsUpdate\AU", True)
            localMachineRegKey.SetValue("NoAutoUpdate", NoAutoUpdate)
            localMachineRegKey.SetValue("AUOptions", AUOptions)
            localMachineRegKey.SetValue("NoAutoRebootWithLoggedOnUsers", NoAutoRebootWithLoggedOnUsers)
            localMachineRegKey.Close()
        Catch ex As Exception
            If FixAutomaticUpdatesRegistrySettingsAndPermissions() Then
                'try again now
                Try
                    localMachineRegKey = Nothing
                    localMachineRegKey = My.Computer.Registry.LocalMachine.OpenSubKey("Software\Policies\Microsoft\Windows\WindowsUpdate\AU", True)
                    localMachineRegKey.SetValue("NoAutoUpdate", NoAutoUpdate)
                    localMachineRegKey.SetValue("AUOptions", AUOptions)
                    localMachineRegKey.SetValue("NoAutoRebootWithLoggedOnUsers", NoAutoRebootWithLoggedOnUsers)
                    localMachineRegKey.Close()
                Catch ex1 As Exception
                    Console.WriteLine("Automatic Updates Registry Settings Failed! \nWarning - Automatic Updates and Automatic Restarts are enabled!\n   Exception: " & ex1.Message)
                    Debug.WriteDebugError("Automatic Updates Registry Settings Failed! \nWarning - Automatic Updates and Automatic Restarts are enabled!\n   Exception: " & ex1.Message)
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes 0, 4 and 0, reversing the 1, 2 and 1 that LoadForm wrote at startup. Exits through
    ''' Environment.Exit do not raise FormClosing, so the startup values stay in the registry on
    ''' those paths.
    ''' </summary>
    Private Sub Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Dim NoAutoUpdate As Integer = 0
        Dim AUOptions As Integer = 4
        Dim NoAutoRebootWithLoggedOnUsers As Integer = 0
        SetAutomaticUpdatesRegistryKeys(NoAutoUpdate, AUOptions, NoAutoRebootWithLoggedOnUsers)

        but_help = Nothing
        but_Main = Nothing
        lbl_main = Nothing
        But_SubMenu = Nothing
        SubMenu_Gutter = Nothing
        SubSubMenu_Gutter = Nothing
        startingX = Nothing
        startingY = Nothing
        EndingX = Nothing
        EndingY = Nothing
        MoveDist = Nothing
        SubText = Nothing
        ActiveMenu = Nothing
        Line_V = Nothing
        Line_H = Nothing
        AnimReady = Nothing
    End Sub

    Public Sub LoadForm(sender As Object)

        AppGlobals.ActiveForm = Me


        'Setup the AutomaticUpdates
        Dim NoAutoUpdate As Integer = 1
        Dim AUOptions As Integer = 2
        Dim NoAutoRebootWithLoggedOnUsers As Integer = 1
        ' Automatic updates and automatic restarts stay disabled until FormClosing writes them
        ' back.
        SetAutomaticUpdatesRegistryKeys(NoAutoUpdate, AUOptions, NoAutoRebootWithLoggedOnUsers)

        loading = True

        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        SystemSettings.UpdateCommonSettings()
        StampAllDebugFilesWithStartupData()

        SystemSettings.SetScreenSize()

        SetSize_New(Me, False, True, True, True) 'just for the graphic button new

        Me.Visible = False
        SetPos(Me)
        SystemSettings.Init()

        'If ShowInstallationGuide then just draw the installation procedure listing and Header...don;t draw Main Menu new.
        With Data.SysData.UofW.Settings.GetSingle("ShowInstallationGuide")
            If Not .BoolValue Then
                DrawHeader_New("Main Menu")
            End If
        End With

        AppGlobals.SurfaceSerialNo = MS_Surface.GetBios_SNO()
        Debug.WriteDebugInfo("~ Startup Complete ~")
        DrawMainMenu()
        ' Updates found at the start are imported when the user says OK, before the tool data is built.
        Dim updatesPath As String = CheckForUpdates()
        If updatesPath <> String.Empty Then My.Application.ImportUpdates(updatesPath)
        ' Dependent tools are created before Scanner builds its tool data, so the data includes
        ' them.
        CheckForDependentTool()
        Scanner.CreateTooldata(Data_Display.Registered)
        Scanner.CreateSubTooldata()
        Scanner.CreateRackClassData()
        PageMenu = "Main Menu"
        pnlStatus_H = sn(45)
        loading = False
        DisplayAboutButton()

        AppGlobals.ActiveForm = Me

        'Successfully Passing all qualification checks
        Manage_21_CFR_11_Forced_Qualification()

        If App.windowed And App.Mode.Length > 0 Then
            Me.AllowTransparency = App.window_allow_transparency
            Me.Opacity = App.window_opacity
            Refresh()
            Update()
        End If
    End Sub

    ''' <summary>
    ''' A missing WorkstationLock_Serial record, or any value other than "!", lets startup continue.
    ''' </summary>
    Public Sub Manage_Failed_Qualification()
        'Force Login to keep software unqualified
        'Force WorkstationConnection

        Editor_Settings.ForceWorkstationConnection()
        ' Unlike the 21 CFR check, a failure reading the serial here is not caught.
        Dim firmwareversion As String = daltaRaSampler.Instance.GetInstrumentSerialNumber
        If daltaRaSampler.Instance.CFR_Part11_Enabled And firmwareversion.Contains("daltaRa VR") Then
            'Allow the VR software to startup if 21 CFR Is locked On...
            Return
        End If


        Dim qualificationStatus = SysData.UofW.SystemInformation.GetSingle("WorkstationLock_Serial", False)
        If (Not IsNothing(qualificationStatus)) AndAlso qualificationStatus.Value = "!" Then
            SplashScreen1.Hide()
            If (App.Mode.Length > 0) Then Return
            daltaRaSampler.Instance.ShowMessage_UsingDialogInstance("Workstation Lock Required" & Environment.NewLine & Environment.NewLine & _
                                     "This version requires your PC to be Locked to an daltaRa Workstation." & Environment.NewLine & _
                                     "You will need to contact Tech Support for assistance before running this version." & Environment.NewLine & _
                                     Environment.NewLine & "Click 'Exit Software And Call Support' to shutdown software..", "Exit Software And Call Support", "", 0)


            ' The process ends here whichever dialog button is pressed. FormClosing does not run,
            ' so the update registry keys are not restored.
            Environment.Exit(0)
        End If

    End Sub

    Public Sub Manage_21_CFR_11_Forced_Qualification()
        'Force a restart with the old standard if this is a first run of 21CFR part 11 feature
        Dim sCurrentVersion As New Version(AppGlobals.lastRunSoftwareVersionNumber)
        Dim sWasEnabledVersion As New Version("1.40.0.0")

        If sCurrentVersion >= sWasEnabledVersion Then
            'This version has 21 CFR part 11 enabled
            '21_CFR_Part_11_Features
            Dim Is21CFR_EnabledSetting = SysData.UofW.Settings.GetSingle("21_CFR_Part_11_Features")
            If Is21CFR_EnabledSetting.BoolValue Then
                'And 21_CFR_Part_11_Features setting is on
                Dim qualificationStatus = SysData.UofW.SystemInformation.GetSingle("WorkstationLock_Password", False)
                Dim mustSetWorkstationLock = False
                Dim firmwareVersion As String
                Try
                    firmwareVersion = daltaRaSampler.Instance.GetInstrumentSerialNumber
                Catch ex As Exception
                    ' If the serial cannot be read, it is treated as empty, which means no
                    ' instrument and no lock prompt.
                    firmwareVersion = ""
                End Try

                'Get the current state of Serial Number
                'and Check that firmware value is an actual machine connect
                'Check that workstation lock password is imported and that WorkstationLock_Password setting is currently empty

                Dim containsSN As Boolean = False
                containsSN = firmwareVersion.Length > 0 And Not firmwareVersion.Contains("daltaRa VR")

                mustSetWorkstationLock = containsSN And IsNothing(qualificationStatus)

                ' A prompt appears only for a real instrument whose lock password record is
                ' missing or "!". A non-empty App.Mode returns before any dialog.
                If (IsNothing(qualificationStatus) OrElse qualificationStatus.Value = "!") AndAlso containsSN Then
                    SplashScreen1.Hide()
                    If (App.Mode.Length > 0) Then Return
                    'Lock the Workstation Lock
                    Dim settingsFrm As New Editor_Settings()
                    daltaRaSampler.m_ignore_21_CFR_Connection_Check_On_Update = True
                    settingsFrm.ManageWorkstationLockFromStartup()
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' On the main menu, the back button exits the software through Back_Click and DoExitSoftware.
    ''' </summary>
    Public Sub DrawHeader_New(ByVal header As String)
        DrawPageHeader_New_3(Me, Header_new, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
        but_back_new.AuxText = "Exit"


        HeaderText(Header_new, header)
    End Sub


    ''' <summary>
    ''' A rack class whose CommsType has parts like "[TC_&lt;id&gt;]", split on ":", depends on tool
    ''' class &lt;id&gt;. That tool is created only if the class exists and no tool "#&lt;id&gt;"
    ''' exists yet, so running this at every startup adds no duplicates.
    ''' </summary>
    Private Sub CheckForDependentTool()
        For Each rackclass As DbRackClass In Data.SysData.UofW.RackClasses.GetAll()
            If rackclass.CommsType <> String.Empty Then
                If rackclass.CommsType.Contains("[TC") Then
                    'we have got a Termal Cycler based RackClass.
                    Dim temsplitString() = rackclass.CommsType.Split(":")
                    For Each item As String In temsplitString
                        If item.StartsWith("[TC") Then
                            Dim toolClassId As String = GetSplit(1, item, "_", False).Replace("]", "").Trim
                            If SysData.UofW.ToolClasses.Contains(toolClassId) And Not SysData.UofW.Tools.Contains(String.Format("#{0}", toolClassId)) Then
                                'So we should configure a caloriTherm tool automatically for the user.
                                CommandBase.CreateGenericTool(toolClassId, True, True)
                            End If
                        End If
                    Next
                End If
            End If
        Next
        'in our case 1 class for parent tool and 1 class for the dependent tool. HRT for example
    End Sub


    ''' <summary>
    ''' The firmware detail is read as "main[:mode]|serial". For example, "2.1:7|1234" gives Main
    ''' 2.1, Sub 7, serial 1234, and firmwareVersion "M:2.1 P:7". When non-empty, it must contain
    ''' "|": index (1) is outside the Try and throws without one. Empty parts and a "Not Available"
    ''' serial become "?".
    ''' </summary>
    Private Sub StampAllDebugFilesWithStartupData()
        Dim firmwareVersionDetail = frmHelp.GetFirmwareVersionAndSerialNumber()

        Dim daltaraSerial As String = "?"
        Dim FirmwareSerial As String = "?"
        Dim firmwareMode As String = "?"


        If firmwareVersionDetail.Length > 0 Then
            daltaraSerial = firmwareVersionDetail.Split("|")(1)
            FirmwareSerial = firmwareVersionDetail.Split("|")(0).Split(":")(0)
            Try
                Dim firmwarePrefix As String = firmwareVersionDetail.Split("|")(0)
                If firmwarePrefix.Contains(":") Then
                    firmwareMode = firmwarePrefix.Split(":")(1)
                End If
            Catch ex As Exception
                firmwareMode = "?"
            End Try
            If daltaraSerial = "" Or daltaraSerial = "Not Available" Then daltaraSerial = "?"
            If FirmwareSerial = "" Then FirmwareSerial = "?"
            If firmwareMode = "" Then firmwareMode = "?"
        End If

        Dim assembly As Assembly = assembly.GetExecutingAssembly()
        Dim versionNumber As String = GetSoftwareVersion(assembly, softwareVersionCustomString, False)
        Dim no = String.Format("START SESSION  >  Software Version:[{0}]     Firmware Version:[Main:{1} Sub:{2}]     daltaRa Serial:[{3}]", versionNumber, FirmwareSerial, firmwareMode, daltaraSerial)


        Debug.Write(no)

        With My.Application.Info.Version
            Dim Maj = .Major
            Dim Min = .Minor
            Dim bld = .Build
            Dim rev = .Revision
            Dim v = $"{Maj}.{Min}.{bld}.{rev}"
            AppGlobals.softwareVersionNumber = v
        End With

        AppGlobals.firmwareVersion = "M:" & FirmwareSerial & " P:" & firmwareMode
        AppGlobals.serialNumber = daltaraSerial

        AuditTrailsModel.ReportAction("Open Software", "", EnumAuditEventLabel.OpenSoftware.ToString, no)

    End Sub

    ''' <summary>
    ''' Same parsing as the startup stamp, except that "Not Available" is kept as the serial. A
    ''' missing mode is caught and becomes "?". Nothing is written to the debug log or audit trail
    ''' here.
    ''' </summary>
    Public Sub UpdateSoftwareFirmwareAndSerialNumbers()

        Dim firmwareVersionDetail = frmHelp.GetFirmwareVersionAndSerialNumber()

        Dim daltaraSerial As String = "?"
        Dim FirmwareSerial As String = "?"
        Dim firmwareMode As String = "?"

        If firmwareVersionDetail.Length > 0 Then
            daltaraSerial = firmwareVersionDetail.Split("|")(1)
            FirmwareSerial = firmwareVersionDetail.Split("|")(0).Split(":")(0)
            Try
                firmwareMode = firmwareVersionDetail.Split("|")(0).Split(":")(1)
            Catch ex As Exception
                firmwareMode = "?"
            End Try
            If daltaraSerial = "" Then daltaraSerial = "?"
            If FirmwareSerial = "" Then FirmwareSerial = "?"
            If firmwareMode = "" Then firmwareMode = "?"
        End If


        With My.Application.Info.Version
            Dim Maj = .Major
            Dim Min = .Minor
            Dim bld = .Build
            Dim rev = .Revision
            Dim v = $"{Maj}.{Min}.{bld}.{rev}"
            AppGlobals.softwareVersionNumber = v
        End With

        AppGlobals.firmwareVersion = "M:" & FirmwareSerial & " P:" & firmwareMode
        AppGlobals.serialNumber = daltaraSerial
    End Sub

    Private Sub DisplayRecoveryWorkflowPanel()

        Dim Warning As String = "A recovered workflow has been detected" & ControlChars.NewLine & _
              "Do you want to open this workflow for editing?"

        FrmDialog.DisplayMessage(Warning, "Yes|No")
        FrmDialog.ShowDialog()
        RecoveryReply(Msg.dialogReply)

    End Sub


    ''' <summary>
    ''' Each call adds another ButClick handler to the same button, so it must be called only once.
    ''' The button's face is drawn with the Segoe MDL2 Assets font, and its text is empty.
    ''' </summary>
    Private Sub DisplayAboutButton()

        With butAbout_new
            .Parent = Me
            Set_HeadButton_New(butAbout_new)
            .Height = sn(45)
            .Width = sn(45)
            .Left = Skin.Background.FramePos_left + sn(30)
            .Top = Skin.Background.FramePos_bottom - sn(29) - .Height
            .AuxText = "About"
            .BackgroundImageLayout = ImageLayout.Stretch
            .Text = ""
            .TextMargin = New Padding(sn(3), sn(5), 0, 0)
            .Font = eFont.Font("Segoe MDL2 Assets", sn(16))
            AddHandler .ButClick, AddressOf AboutBut_Click
        End With


    End Sub


    ''' <summary>
    ''' Yes opens the recovered workflow and then acts on any run request the editor leaves in
    ''' dialogMessage. No deletes the recovered file, and a failed delete is only logged. Any other
    ''' reply leaves the file in place.
    ''' </summary>
    Private Sub RecoveryReply(ByVal STATUS As DialogResult)
        Select Case STATUS
            Case DialogResult.Yes
                PerformOperation(enumOperation.Recovery, "")
                If dialogMessage <> "" Then
                    If dialogMessage.StartsWith(ListDisplay.RunFromEditor.ToString.ToUpper & ":") Then
                        PerformOperation(enumOperation.Run, GetSplit(1, dialogMessage, ":", False), Workflow_Run_2.runType.FromEditor)
                    ElseIf dialogMessage.StartsWith(ListDisplay.RunFromEditor_Unsaved.ToString.ToUpper & ":") Then
                        PerformOperation(enumOperation.Run_Unsaved, GetSplit(1, dialogMessage, ":", False), Workflow_Run_2.runType.FromEditor)
                    End If
                End If
            Case DialogResult.No
                Try
                    RecoveredWorkFlowFound.Delete()
                Catch ex As Exception
                    Debug.WriteDebugError(ex)
                End Try
        End Select

    End Sub

    ''' <summary>
    ''' Looks on every ready, non-network drive for daltaRa\Updates\Available containing at least
    ''' one folder. It picks the drive whose Available folder was written last; a tie keeps the
    ''' drive found first. It returns that path only when the user does not press Cancel. No update,
    ''' Cancel or any exception all return an empty string.
    ''' </summary>
    Private Function CheckForUpdates() As String
        Try

            Dim currentDriveName As String = String.Empty
            Dim parentFolderPath As String = String.Empty
            Dim newestUpdate As DateTime = DateTime.MinValue
            Dim newestUpdatePath As String = String.Empty
            Dim newestUpdateDriveName As String = String.Empty
            Dim drivesFoundWithUpdates As Integer = 0

            'find the drive with the newest updates on it
            For Each drive As IO.DriveInfo In My.Computer.FileSystem.Drives
                'if the drive is a network drive - ignore it
                If drive.DriveType = IO.DriveType.Network Then Continue For

                Dim driveIsReady As Boolean = drive.IsReady

                If driveIsReady Then
                    currentDriveName = drive.Name

                    parentFolderPath = Path.Combine(currentDriveName, "daltaRa", "Updates", "Available")

                    Dim parentFolderInfo As New DirectoryInfo(parentFolderPath)

                    If parentFolderInfo.Exists Then

                        If (parentFolderInfo.GetDirectories.Count > 0) Then
                            'if we find an update then increment the count of drives with updates
                            drivesFoundWithUpdates += 1
                            'if first drive with update then set that drive as newest update
                            If drivesFoundWithUpdates = 1 Then
                                newestUpdate = parentFolderInfo.LastWriteTime
                                newestUpdatePath = parentFolderPath
                                newestUpdateDriveName = currentDriveName
                            Else
                                'me means newest update and parentFolderInfo.LastWriteTime is the last write time for the current drive root folder
                                If parentFolderInfo.LastWriteTime > newestUpdate Then
                                    'so the current drive has an update created more recently
                                    newestUpdate = parentFolderInfo.LastWriteTime
                                    newestUpdatePath = parentFolderPath
                                    newestUpdateDriveName = currentDriveName
                                End If
                            End If
                        End If
                    End If
                Else
                    'Dont check the drive - its not ready - skip it
                    ' e.g. if you change to a drive letter that has no media in it like an empty CD drive or an external USB HDD that isn't plugged in or powered on
                End If

            Next

            If drivesFoundWithUpdates > 0 Then
                Dim message As String = ""
                Dim updateLocationMessage As String = ""

                message = "New Updates that need to be installed have been found on your system" & _
                    ControlChars.NewLine & "Press 'OK' to install these updates now or 'Cancel' to install later"

                If drivesFoundWithUpdates > 1 Then
                    ' The drive is named only when more than one drive has updates.
                    updateLocationMessage = String.Format("Most recent updates found on Drive: {0}. Download time: {1}", newestUpdateDriveName, newestUpdate)
                Else
                    updateLocationMessage = String.Format("Updates Download time: {0}", newestUpdate)
                End If

                FrmDialog.DisplayMessage(Warning_message:=message, Rightbutton_caption:="Cancel|OK", Msg_Source:=Me, SepMsg:=updateLocationMessage)
                FrmDialog.ShowDialog(Me)
                If Msg.dialogReply = DialogResult.Cancel Then
                    Return String.Empty
                Else
                    Return newestUpdatePath
                End If
            Else
                Return String.Empty
            End If

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


#Region "Control Click and Move Functions"

    Private Sub OnMessageCommand_DisplayToolEngagedMessage(ByVal sender As Object, ByVal args As wfGraphicEventArgs)
        OnGraphicCommand(sender, args)

    End Sub

    ''' <summary>
    ''' Active_Form is set before dispatch so the interpreter draws on this form. Calls from other
    ''' threads are marshalled with Invoke, which waits for the UI thread. Exceptions are only
    ''' logged.
    ''' </summary>
    Private Sub OnGraphicCommand(ByVal sender As Object, ByVal args As wfGraphicEventArgs)

        'The rule is determined by the Controller that last requested the change
        'most vcomponents should be tied to one controll - but some need to break ranks such as temperature.
        'but this command should be coming from the workflow instance

        Graphics_Interpreter.Active_Form = Me
        If showOnGraphics Then Console.WriteLine("OnGraphics = " & Graphics_Interpreter.Active_Form.Name)

        Try
            If Me.InvokeRequired Then
                Dim d As New wfGraphicEventDelegate(AddressOf Graphics_Interpreter.Graphic_Handler)
                Me.Invoke(d, New Object() {args})
            Else
                Graphics_Interpreter.Graphic_Handler(args)
            End If
        Catch ex As Exception
            Debug.WriteDebug(ex.ToString)
        End Try

    End Sub

#End Region
#Region "Display Main Menu Pages"

    ''' <summary>
    ''' MenuPage is as wide as the form less sn(60), and its height is 0.442 of that width, centred
    ''' and shifted down sn(8). For example, a form 900 wide gives a page 840 wide and 371 tall
    ''' (371.28 rounded).
    ''' </summary>
    Private Sub DrawMainMenu()
        LoadMenuData()

        MenuPage = New pnl_SimplePanel
        With MenuPage
            .Parent = Me
            Set_SimplePanel_New(MenuPage)
            .Width = Me.Width - sn(60)
            .Height = .Width * 0.442F
            .Top = (Me.Height - .Height) / 2 + sn(8)
            .Left = (Me.Width - .Width) / 2
            .TextAlign = ContentAlignment.TopCenter
            .Font = eFont.Font("Calibri", sn(15), FontStyle.Bold)
            .Text = String.Empty
            .ForeColor = Color.Black
            .Visible = True
            .AuthTask = EnumPermission.None
        End With

        Load_MainMenu()

        Load_SubMenu()
        Load_SubSubMenu()

    End Sub


    ''' <summary>
    ''' Fills the parallel menu tables that DrawMainMenu reads, so it must run before the buttons
    ''' are built. Help indexes are built from the texts, so they change whenever a text changes.
    ''' </summary>
    Private Sub LoadMenuData()

        MainText(0) = "Workflow"
        MainHelpIndex(0) = String.Format("Main|{0}", MainText(0))
        MainAuthLevel(0) = EnumPermission.None
        MainHlstyle(0) = but_SimpleButton.eHLStyle.List
        MainMenuImage(0) = Images.SetBitmap(My.Resources.MainMenuIcon_Workflow, 1, 1)
        SubText(0, 0) = "New"
        SubMenuImage(0, 0) = Images.SetBitmap(My.Resources.MainMenuIcon_Workflow_Create, 1, 1)
        SubHelpIndex(0, 0) = String.Format("Main|{0}|{1}", MainText(0), SubText(0, 0))
        SubAuthLevel(0, 0) = EnumPermission.WOO_New
        SubHlstyle(0, 0) = but_SimpleButton.eHLStyle.Normal
        SubText(0, 1) = "Open"
        SubMenuImage(0, 1) = Images.SetBitmap(My.Resources.MainMenuIcon_Workflow_Edit, 1, 1)
        SubHelpIndex(0, 1) = String.Format("Main|{0}|{1}", MainText(0), SubText(0, 1))
        SubAuthLevel(0, 1) = EnumPermission.WOO_edit
        SubHlstyle(0, 1) = but_SimpleButton.eHLStyle.Normal
        SubText(0, 2) = "Run"
        SubMenuImage(0, 2) = Images.SetBitmap(My.Resources.MainMenuIcon_Workflow_Run3, 1, 1)
        SubHelpIndex(0, 2) = String.Format("Main|{0}|{1}", MainText(0), SubText(0, 2))
        SubAuthLevel(0, 2) = EnumPermission.WOM_Execute
        SubHlstyle(0, 2) = but_SimpleButton.eHLStyle.Normal
        MainText(1) = "Resources"
        MainHelpIndex(1) = String.Format("Main|{0}", MainText(1))
        MainAuthLevel(1) = EnumPermission.None
        MainHlstyle(1) = but_SimpleButton.eHLStyle.List
        MainMenuImage(1) = Images.SetBitmap(My.Resources.MainMenuIcon_Deck, 1, 1)
        SubText(1, 0) = "Racks"
        SubMenuImage(1, 0) = Images.SetBitmap(My.Resources.MainMenuIcon_Racks, Color.Black)
        SubHelpIndex(1, 0) = String.Format("Main|{0}", SubText(1, 0))
        SubAuthLevel(1, 0) = EnumPermission.None
        SubHlstyle(1, 0) = but_SimpleButton.eHLStyle.Normal
        SubText(1, 1) = "Tools"
        SubMenuImage(1, 1) = Images.SetBitmap(My.Resources.MainMenuIcon_Tools, 1, 1)
        SubHelpIndex(1, 1) = String.Format("Main|{0}", SubText(1, 1))
        SubAuthLevel(1, 1) = EnumPermission.None
        SubHlstyle(1, 1) = but_SimpleButton.eHLStyle.Normal
        SubText(1, 2) = "Accessories"
        SubMenuImage(1, 2) = Images.SetBitmap(My.Resources.MainMenuIcon_Acc, 1, 1)
        SubHelpIndex(1, 2) = String.Format("Main|{0}", SubText(1, 2))
        SubAuthLevel(1, 2) = EnumPermission.Deck_Edit
        SubHlstyle(1, 2) = but_SimpleButton.eHLStyle.Normal
        MainText(2) = "System"
        MainHelpIndex(2) = String.Format("Main|{0}", MainText(2))
        MainAuthLevel(2) = EnumPermission.None
        MainHlstyle(2) = but_SimpleButton.eHLStyle.List
        MainMenuImage(2) = Images.SetBitmap(My.Resources.MainMenuIcon_User3, 1, 1)

        SubText(2, 0) = "Service"
        SubMenuImage(2, 0) = Images.SetBitmap(My.Resources.service, 1, 1)
        SubHelpIndex(2, 0) = String.Format("Main|{0}", SubText(2, 0))
        SubAuthLevel(2, 0) = EnumPermission.None
        SubHlstyle(2, 0) = but_SimpleButton.eHLStyle.List
        SubSubText(0, 0) = "Calibrate Deck"
        SubSubMenuImage(0, 0) = Nothing
        SubSubHelpIndex(0, 0) = String.Format("Main|{0}", SubSubText(0, 0))
        SubSubAuthLevel(0, 0) = EnumPermission.Calibrate
        SubSubHlstyle(0, 0) = but_SimpleButton.eHLStyle.Normal
        SubSubText(0, 1) = "Instructions"
        SubSubMenuImage(0, 1) = Nothing
        SubSubHelpIndex(0, 1) = String.Format("Main|{0}", SubSubText(0, 1))
        SubSubAuthLevel(0, 1) = EnumPermission.None
        SubSubHlstyle(0, 1) = but_SimpleButton.eHLStyle.Normal
        SubSubText(0, 2) = "Backup and Restore"
        SubSubMenuImage(0, 2) = Nothing
        SubSubHelpIndex(0, 2) = String.Format("Main|{0}", SubSubText(0, 2))
        SubSubAuthLevel(0, 2) = EnumPermission.Data_Archive
        SubSubHlstyle(0, 2) = but_SimpleButton.eHLStyle.Normal
        SubSubText(0, 3) = "Install Targeted Update"
        SubSubMenuImage(0, 3) = Nothing
        SubSubHelpIndex(0, 3) = String.Format("Main|{0}", SubSubText(0, 3))
        SubSubAuthLevel(0, 3) = EnumPermission.Update_Install
        SubSubHlstyle(0, 3) = but_SimpleButton.eHLStyle.Normal

        SubText(2, 1) = "Records"
        SubMenuImage(2, 1) = Images.SetBitmap(My.Resources.Reports, 1, 1)
        SubHelpIndex(2, 1) = String.Format("Main|{0}", SubText(2, 1))
        SubAuthLevel(2, 1) = EnumPermission.None
        SubHlstyle(2, 1) = but_SimpleButton.eHLStyle.Normal
        SubSubText(1, 0) = "Workflow Reports"
        SubSubMenuImage(1, 0) = Nothing
        SubSubHelpIndex(1, 0) = String.Format("Main|{0}", SubSubText(1, 0))
        SubSubAuthLevel(1, 0) = EnumPermission.WRV_View
        SubSubHlstyle(1, 0) = but_SimpleButton.eHLStyle.Normal
        SubSubText(1, 1) = "Audit Trail"
        SubSubMenuImage(1, 1) = Nothing
        SubSubHelpIndex(1, 1) = String.Format("Main|{0}", SubSubText(1, 1))
        SubSubAuthLevel(1, 1) = EnumPermission.ATV_view
        SubSubHlstyle(1, 1) = but_SimpleButton.eHLStyle.Normal
        SubSubText(1, 2) = "Export"
        SubSubMenuImage(1, 2) = Nothing
        SubSubHelpIndex(1, 2) = String.Format("Main|{0}", SubSubText(1, 2))
        SubSubAuthLevel(1, 2) = EnumPermission.Export_Execute
        SubSubHlstyle(1, 2) = but_SimpleButton.eHLStyle.Normal

        ' When access levels are off, SubText(2, 2) is never assigned here.
        If SysData.UofW.Settings.GetSingle("User_Accounts_Access_Levels").BoolValue Then
            SubText(2, 2) = "Administration"
        Else
            'Remove Administration Menu
            SubSubText(2, 2) = ""
        End If

        SubMenuImage(2, 2) = Images.SetBitmap(My.Resources.admin, 1, 1)
        SubHelpIndex(2, 2) = String.Format("Main|{0}", SubText(2, 2))
        SubAuthLevel(2, 2) = EnumPermission.None
        SubHlstyle(2, 2) = but_SimpleButton.eHLStyle.List
        SubSubText(2, 0) = "User Accounts"
        SubSubMenuImage(2, 0) = Nothing
        SubSubHelpIndex(2, 0) = String.Format("Main|{0}", SubSubText(2, 0))
        SubSubAuthLevel(2, 0) = EnumPermission.USR_Edit
        SubSubHlstyle(2, 0) = but_SimpleButton.eHLStyle.Normal
        SubSubText(2, 1) = "User Access Levels"
        SubSubMenuImage(2, 1) = Nothing
        SubSubHelpIndex(2, 1) = String.Format("Main|{0}", SubSubText(2, 1))
        SubSubAuthLevel(2, 1) = EnumPermission.PRM_Edit
        SubSubHlstyle(2, 1) = but_SimpleButton.eHLStyle.Normal
    End Sub

    Private Sub Load_MainMenu()
        butWidth = sn(198)
        'befor above gutter gutter was variable for all 3 main buttons
        butHeight = sn(110)

        lblHeight = sn(33)
        ' This gives four equal gutters around three buttons. Taking a page 840 wide and sn(198) =
        ' 198, the gutter is (840 - 594) / 4 = 61.5, stored as 62 because of Integer rounding. The
        ' Lefts are then 62, 322 and 582.
        xpos = (MenuPage.Width - butWidth * 3) / 4

        For i As Integer = 0 To 2
            but_Main(i) = New but_SimpleButton

            With but_Main(i)
                .Parent = MenuPage
                .Visible = False 'start invisible

                Set_MainMenuButton_New(but_Main(i))
                .Width = butWidth
                .Height = butHeight
                .Tag = MainText(i)
                .Visible = True

                .HelpIndex = "Main Menu-" & MainText(i)

                .Top = sn(35)
                .Left = (i + 1) * xpos + i * .Width
                .Image = MainMenuImage(i)
                .ImageSize = New Size(but_Main(i).Width * 0.8, but_Main(i).Height * 0.8)
                .ImageAlign = ContentAlignment.BottomCenter
                .HLStyle = MainHlstyle(i)


                .AuthTask = MainAuthLevel(i)
                AddHandler .ButCLick, AddressOf MainMenu_Click
            End With

        Next i

        For i As Integer = 0 To 2
            lbl_main(i) = New pnl_SimplePanel
            With lbl_main(i)
                .Parent = MenuPage
                .Left = but_Main(i).Left
                Set_Transparent(lbl_main(i))
                .Top = but_Main(i).Top + butHeight + sn(2)
                .Visible = True

                .Height = lblHeight
                .Width = butWidth
                .Text = MainText(i)
                .Tag = MainText(i)
                .TextAlign = ContentAlignment.MiddleCenter
                .BackColor = Color.Transparent
                .ForeColor = Color.Black
                .Font = eFont.Font("Arial", sn(17))
                .AuthTask = EnumPermission.None
                ' The label also raises MainMenu_Click and carries the same Tag, so clicking the
                ' caption opens the menu too.
                AddHandler .ButCLick, AddressOf MainMenu_Click
            End With
        Next i
    End Sub

    ''' <summary>
    ''' Sub buttons are built once, hidden, and reused for every main menu. ShowSubMenu fills in
    ''' their text, image, permission and position each time a menu opens.
    ''' </summary>
    Private Sub Load_SubMenu()
        butWidth = sn(198)
        butHeight = sn(88)
        SubMenu_Gutter = (MenuPage.Width - 3 * butWidth) / 4

        For i As Integer = 0 To 2
            But_SubMenu(i) = New but_SimpleButton

            With But_SubMenu(i)
                .Parent = MenuPage
                .Visible = False 'start invisible

                Set_MainMenuButton_New(But_SubMenu(i))
                .Text = String.Empty
                .Tag = .Text
                .Width = butWidth
                .Height = butHeight

                .Top = sn(275) 'To become monitor height
                .Left = (i + 1) * SubMenu_Gutter + i * .Width
                .ImageSize = New Size(.Width * 0.65, .Height * 0.72)

                .ImagePosition = New PointF(-1, sn(15))
                .ImageAlign = ContentAlignment.MiddleCenter
                .TextImageRelation = TextImageRelation.ImageAboveText


                .AuthDisabled = True
                .AuthShowWarn = True
                .Locked = False
                AddHandler .ButMouseUp, AddressOf SubMenu_Click

                .Visible = False 'start invisible
            End With

        Next i

    End Sub

    Private Sub Load_SubSubMenu()
        butWidth = sn(198)
        butHeight = sn(45)

        ' Five gutters around four buttons. Taking a page 840 wide, (840 - 792) / 5 = 9.6 is
        ' stored as 10, giving Lefts 10, 218, 426 and 634.
        SubSubMenu_Gutter = (MenuPage.Width - 4 * butWidth) / 5



        For i As Integer = 0 To 3
            But_SubSubMenu(i) = New but_SimpleButton

            With But_SubSubMenu(i)
                .Parent = MenuPage
                .Visible = False 'start invisible

                Set_MainMenuButton_New(But_SubSubMenu(i))
                .Text = String.Empty
                .Tag = .Text
                .Width = butWidth
                .Height = butHeight

                .Top = sn(275)
                .Left = (i + 1) * SubSubMenu_Gutter + i * .Width
                .ImageSize = New Size(.Width * 0.5, .Height * 0.5)

                .ImagePosition = New PointF(-1, sn(15))
                .ImageAlign = ContentAlignment.TopCenter
                .TextImageRelation = TextImageRelation.ImageAboveText


                .AuthDisabled = True
                .AuthShowWarn = True
                .Locked = False
                AddHandler .ButMouseUp, AddressOf SubSubMenu_Click

                .Visible = False 'start invisible
            End With

        Next i

    End Sub

#End Region

#Region "Header Buttons - Click Functions"

    ''' <summary>
    ''' The audit entry is written first, whether or not the user confirms. The confirmation box is
    ''' centred horizontally near the bottom of MenuPage, which must already exist; for example, a
    ''' form 900 wide places it at x = 225.
    ''' </summary>
    Sub DoExitSoftware(ByVal sender As but_IndentedRound, ByVal showConfirmationPopup As Boolean, Optional ByVal parentForm As Form = Nothing)

        If sender IsNot Nothing Then
            AuditTrailsModel.ReportAction(EnumAuditEventType.Navigate, , EnumAuditEventLabel.GoBackButtonClick.ToString, sender.Text)
        Else
            AuditTrailsModel.ReportAction(EnumAuditEventType.Navigate, , EnumAuditEventLabel.CloseApplicationWindow.ToString)
        End If

        If showConfirmationPopup Then
            Dim Xpos As Integer = (Me.Width / 2) - (sn(450) / 2)
            Dim Ypos As Integer = MenuPage.Top + MenuPage.Height - sn(70)

            If Not IsNothing(parentForm) Then
                FrmDialog.DisplayFixedMsg(parentForm, Xpos, Ypos, sn(450), sn(60), "Press OK to Quit", "OK|Cancel")
                FrmDialog.ShowDialog(parentForm)
            Else
                FrmDialog.DisplayFixedMsg(Me, Xpos, Ypos, sn(450), sn(60), "Press OK to Quit", "OK|Cancel")
                FrmDialog.ShowDialog(Me)
            End If
        End If

        ' Or evaluates both sides, but without a popup the stale dialogReply cannot change the
        ' result.
        If Msg.dialogReply = DialogResult.OK Or Not showConfirmationPopup Then

            AuditTrailsModel.ReportAction(EnumAuditEventType.CloseApplication, "User Session", EnumAuditEventLabel.EndApplicationSession.ToString)

            If Not IsNothing(parentForm) Then
                parentForm.Close()
                parentForm.Dispose()
            End If

            ' Close on this form raises FormClosing, which restores the update registry keys
            ' before End stops the process.
            BaseForm.Close()
            BaseForm.Dispose()

            Me.Close()
            Me.Dispose()

            End
        End If

        If Not IsNothing(sender) Then
            sender.HLState = False
        End If

    End Sub

    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs) Implements iFormDisplay_New.Back_Click
        DoExitSoftware(sender, True)
    End Sub

    Private Sub EnableHeader(ByVal status As Boolean)
        HeaderButtons_Enabled(status, but_back_new, but_help_new, but_user_new, but_bat_new, but_settings_new)
    End Sub

#End Region

#Region "Main, Sub and Sub/Sub Menu Click"

    ''' <summary>
    ''' The main buttons and their labels both carry the MainText value as Tag, and only those three
    ''' values are handled.
    ''' </summary>
    Private Sub MainMenu_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        sender.Update()
        MenuSelection = sender.Tag.ToString 'get the menu ID of the button clicked 
        Select Case MenuSelection


            Case "Workflow"
                DisplaySubmenu(0)

            Case "Resources"
                DisplaySubmenu(1)

            Case "System"
                DisplaySubmenu(2)

        End Select

    End Sub

    ''' <summary>
    ''' With access levels on, this loops until a username is set, using the default-user login type
    ''' when DefaultUser has status 1. With them off, DefaultUser is logged in with an empty
    ''' password. If that fails, manual login repeats and every third failure offers a Guest login.
    ''' Main buttons are made visible only after a user is logged in.
    ''' </summary>
    Public Sub ShowLoginMsg()

        'Check for Forced DefaultUser Log In
        UserModel.SetDefaultUserStatus()

        If SysData.UofW.Settings.GetSingle("User_Accounts_Access_Levels").BoolValue = True Then

            Do
                If SysData.UofW.UserRepository.GetSingle("DefaultUser").Status = 1 Then
                    If String.IsNullOrEmpty(ActiveSession.User.Username) Then
                        LogIn.LoadForm(Me, LogIn.EnumLoginType.DefaultUserLogin, "", False, "")
                        LogIn.ShowDialog(Me)
                    End If
                Else
                    If String.IsNullOrEmpty(ActiveSession.User.Username) Then
                        LogIn.LoadForm(Me, LogIn.EnumLoginType.StartupLogin, "", False, "")
                        LogIn.ShowDialog(Me)
                    End If
                End If
                If Not String.IsNullOrEmpty(ActiveSession.User.Username) Then
                    Exit Do
                End If
            Loop

        Else
            If LogIn.LoginUser("DefaultUser", "", True) = False Then

                FrmDialog.DisplayMessage("Auto Login Failed. Click 'OK' to manually log in.", "OK", Me)
                FrmDialog.ShowDialog(Me)
                Dim i As Integer
                i = 0
                Do
                    If String.IsNullOrEmpty(ActiveSession.User.Username) Then
                        LogIn.LoadForm(Me, LogIn.EnumLoginType.StartupLogin, "", False, "")
                        LogIn.ShowDialog(Me)
                    End If
                    If Not String.IsNullOrEmpty(ActiveSession.User.Username) Then Exit Do

                    i = i + 1

                    If i = 3 Then
                        ' The counter restarts, so the Guest offer comes back after every three
                        ' further failures.
                        i = 0
                        FrmDialog.DisplayMessage("3 attempted logins have failed." & ControlChars.NewLine & _
                                                  "Click 'OK' to log in as a 'Guest' user " & ControlChars.NewLine & _
                                                  "or 'Cancel' to keep trying to manually log in.", "OK|Cancel", Me)
                        FrmDialog.ShowDialog(Me)

                        If Msg.dialogReply = DialogResult.OK Then
                            If LogIn.LoginUser("Guest", "guest", True) = False Then
                                FrmDialog.DisplayMessage("Auto 'Guest' login Failed." & ControlChars.NewLine & _
                                "You will need your System Administrator to assist you." & ControlChars.NewLine & _
                                "Click 'OK' to take you back to the log in screen.", "OK", Me)
                                FrmDialog.ShowDialog(Me)
                            End If
                        End If
                    End If

                Loop


            End If


        End If

        For i As Integer = 0 To 2
            but_Main(i).Visible = True
            lbl_main(i).Visible = True
        Next i

    End Sub

    Private Sub AboutBut_Click(sender As but_IndentedRound, e As EventArgs)

        Dim aboutHelp = New frmHelp()
        aboutHelp.LoadForm("About", enumHelpType.Normal)
        aboutHelp.ShowDialog()
        aboutHelp = Nothing

        sender.HLState = False

    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Order matters here. An open sub-sub menu is closed first: passing ActiveSubMenu makes
    ''' DisplaySubSubmenu toggle it off and set it to -1. Then the open sub menu retracts. Clicking
    ''' the already open main menu leaves everything closed; any other main menu opens.
    ''' </summary>
    Public Sub DisplaySubmenu(Menu As Integer)

        If ActiveSubMenu <> -1 Then DisplaySubSubmenu(ActiveSubMenu)

        If ActiveMenu <> -1 Then ShowSubMenu(ActiveMenu, False, True) 'dosubmenu of other selected menu back to home position

        If Menu = ActiveMenu Then

            ActiveMenu = -1

        ElseIf Menu <> ActiveMenu Then

            ShowSubMenu(Menu, True, True)

            ActiveMenu = Menu

        End If

    End Sub

    ''' <summary>
    ''' This toggles. Passing the index that is already open closes it and sets ActiveSubMenu to -1.
    ''' </summary>
    Private Sub DisplaySubSubmenu(ByVal SubMenu As Integer)
        If ActiveSubMenu <> -1 Then ShowSub_SubMenu(ActiveMenu, ActiveSubMenu, False, True) 'dosubmenu of other selected menu back to home position

        If SubMenu = ActiveSubMenu Then
            ActiveSubMenu = -1

        ElseIf SubMenu <> ActiveSubMenu Then

            ShowSub_SubMenu(ActiveMenu, SubMenu, True, True)
            ActiveSubMenu = SubMenu

        End If

    End Sub

    ''' <summary>
    ''' The animation is synchronous on the UI thread. Each step moves the three shared sub buttons
    ''' and calls MenuPage.Update, and Delay is 0 here. When opening, all buttons start on the
    ''' clicked main button, drop to EndingY, then slide sideways to their slots. When closing, they
    ''' move back and are hidden. Opening is always True, so its Case handles ShowMenu = True.
    ''' </summary>
    Private Sub ShowSubMenu(ByVal subMenu As Integer, ByVal ShowMenu As Boolean, Optional ByVal multiselect As Boolean = False)


        Dim Opening As Boolean = True
        Dim MyTimerPeriod As Integer = sn(10)
        Dim MyAnimSteps As Integer = sn(10)
        Dim Delay As Integer = 0

        startingX = but_Main(subMenu).Left
        startingY = but_Main(subMenu).Top
        EndingY = sn(230)

        For i As Integer = 0 To 2
            EndingX(i) = (i + 1) * SubMenu_Gutter + i * But_SubMenu(i).Width
        Next


        Select Case ShowMenu  '////// Immediate command
            Case False

                For i As Integer = 0 To 2
                    ' When closing, the buttons move from their slots back toward the main
                    ' button's Left. With a page 840 wide and the Resources button at 322, the
                    ' slots 62, 322 and 582 give steps of 26, 0 and -26.
                    MoveDist(i) = ((startingX - EndingX(i)) / MyAnimSteps)
                Next i
                MoveDistY = ((startingY - EndingY) / MyTimerPeriod)

                For i As Integer = 0 To MyAnimSteps - 1
                    Threading.Thread.Sleep(Delay)
                    But_SubMenu(0).Left += MoveDist(0)
                    But_SubMenu(1).Left += MoveDist(1)
                    But_SubMenu(2).Left += MoveDist(2)
                    MenuPage.Update()
                Next i

                For i As Integer = 0 To MyTimerPeriod - 1
                    Threading.Thread.Sleep(Delay)
                    But_SubMenu(0).Top += MoveDistY
                    But_SubMenu(1).Top += MoveDistY
                    But_SubMenu(2).Top += MoveDistY
                    MenuPage.Update()
                Next i

                'reset State and visibilty of buttons...
                For j As Integer = 0 To 2
                    But_SubMenu(j).Visible = False
                Next

                For j As Integer = 0 To 2
                    but_Main(j).Enabled = True 'enable main buttons
                    but_Main(j).HLState = False
                Next

                MenuPage.Update()

            Case Opening

                For i As Integer = 0 To 2
                    If i = subMenu Then ' show subMenu buttons for selected Main Menu button
                        but_Main(i).HLState = True
                        but_Main(i).Enabled = True
                    Else
                        If Not multiselect Then but_Main(i).Enabled = False
                        but_Main(i).HLState = False
                    End If
                Next i

                'determine sub menu items to be shown, then optimal animation
                For i As Integer = 0 To 2

                    With But_SubMenu(i)

                        .Text = SubText(subMenu, i)
                        .BringToFront()

                        If .Text <> String.Empty Then

                            .Left = startingX
                            .Top = startingY
                            .BringToFront()
                            .Tag = But_SubMenu(i).Text
                            .Image = SubMenuImage(subMenu, i)
                            .Visible = True
                            .ImageSize = New Size(But_SubMenu(i).Width * 0.56, But_SubMenu(i).Height * 0.72)
                            .ImageAlign = ContentAlignment.TopCenter
                            .HelpIndex = SubHelpIndex(subMenu, i)
                            .AuthTask = SubAuthLevel(subMenu, i)
                            ' New stays disabled while no tools are registered. Otherwise the
                            ' shared button is enabled again here.
                            If (SubAuthLevel(subMenu, i) = EnumPermission.WOO_New) And (SysData.UofW.Tools.Count = 0) Then
                                .Enabled = False
                            Else
                                .Enabled = True
                            End If
                            .HLStyle = SubHlstyle(subMenu, i)
                            ' A None highlight style locks the button.
                            If SubHlstyle(subMenu, i) = but_SimpleButton.eHLStyle.None Then
                                .Locked = True
                            Else
                                .Locked = False
                            End If


                            MoveDist(i) = ((EndingX(i) - startingX) / MyAnimSteps)

                        Else

                            .Visible = False

                        End If

                    End With

                Next

                'sub menu close - under the main menu items
                MoveDistY = ((EndingY - startingY) / MyTimerPeriod)
                ' MoveDistY is rounded to an Integer. Taking sn(n) = n, (230 - 35) / 10 = 19.5
                ' rounds to 20, and ten steps end at 235. That is why Top is snapped to EndingY
                ' afterwards.
                For i As Integer = 0 To MyTimerPeriod - 1
                    Threading.Thread.Sleep(Delay)
                    But_SubMenu(0).Top += MoveDistY
                    But_SubMenu(1).Top += MoveDistY
                    But_SubMenu(2).Top += MoveDistY
                    MenuPage.Update()
                Next

                ' adjust sub menu items to go under the 3 main menu items
                But_SubMenu(0).Top = EndingY
                But_SubMenu(1).Top = EndingY
                But_SubMenu(2).Top = EndingY
                MenuPage.Update()

                'move sub menu items sideways under main menu item
                For i As Integer = 0 To MyAnimSteps - 1
                    Threading.Thread.Sleep(Delay)
                    But_SubMenu(0).Left += MoveDist(0)
                    But_SubMenu(1).Left += MoveDist(1)
                    But_SubMenu(2).Left += MoveDist(2)
                    MenuPage.Update()
                Next

                ' The Left values are snapped for the same reason, because MoveDist is also
                ' rounded per step.
                But_SubMenu(0).Left = EndingX(0)
                But_SubMenu(1).Left = EndingX(1)
                But_SubMenu(2).Left = EndingX(2)
                MenuPage.Update()

        End Select
        Timer_Animation.Enabled = False
        SetSubMenu(subMenu)

    End Sub

    ''' <summary>
    ''' The three sub buttons are shared by all main menus. An Enabled value set here stays on that
    ''' slot until another case here changes it, or until the closing branch of ShowSub_SubMenu
    ''' enables it. System has no case and changes nothing.
    ''' </summary>
    Private Sub SetSubMenu(subMenu As Integer)

        Select Case subMenu

            Case EnumSubMenu.Workflow

                If SysData.UofW.Workflows.Count > 0 Then

                    But_SubMenu(1).Enabled = True
                    But_SubMenu(2).Enabled = True

                Else

                    ' With no workflows only Run is disabled; Open keeps its current state.
                    But_SubMenu(2).Enabled = False

                End If

            Case EnumSubMenu.Resources

                'racks
                If SysData.UofW.RackClasses.Count > 0 Then
                    But_SubMenu(0).Enabled = True
                Else
                    But_SubMenu(0).Enabled = False
                End If

                'tool classes
                If SysData.UofW.ToolClasses.Count > 0 Then
                    But_SubMenu(1).Enabled = True
                Else
                    But_SubMenu(1).Enabled = False
                End If

                'accessories
                If SysData.UofW.RackClasses.Count > 0 Then
                    ' Accessories is gated on the rack class count, the same as Racks.
                    But_SubMenu(2).Enabled = True
                Else
                    But_SubMenu(2).Enabled = False
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Dispatch is by the clicked button's Tag, which ShowSubMenu copies from SubText. Every
    ''' SubText entry must therefore differ from every other one across all three main menus. Select
    ''' Case takes the first Case that matches, and renaming an entry in LoadMenuData changes which
    ''' screen opens. The audit entry is written before any screen opens, so it is recorded even
    ''' when that screen fails.
    ''' </summary>
    Private Sub SubMenu_Click(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs)

        SubMenuSelection = sender.Tag.ToString

        Dim selectionMsg As String = $"Main Menu Option: '{MenuSelection} - {SubMenuSelection}' selected"

        AuditTrailsModel.ReportAction(EnumAuditEventType.Navigate, , EnumAuditEventLabel.SelectOptionFromList.ToString, MenuSelection, SubMenuSelection)

        Try

            Select Case SubMenuSelection

                Case SubText(0, 0)
                    ' After the new-workflow editor closes, its dialogMessage decides what
                    ' follows: a run request, a run from the editor, or full calibration for
                    ' "[<CALIBRATE>]".
                    we = New Editor_Workflow
                    AuditTrailsModel.ReportAction(EnumAuditEventType.CreateRecord, "Workflow", EnumAuditEventLabel.CreateWorkflow.ToString)
                    we.LoadForm(, , Editor_Workflow.EditorMode.Edit)
                    Header_new.Hide()
                    we.ShowDialog()
                    we = Nothing
                    Header_new.Show()

                    If dialogMessage.StartsWith(ListDisplay.RunFile.ToString.ToUpper & ":") Then
                        PerformOperation(enumOperation.Run, GetSplit(1, dialogMessage, ":", False), Workflow_Run_2.runType.FromEditor)
                    Else
                        PerformRunRequest()
                    End If
                    If dialogMessage = "[<CALIBRATE>]" Then
                        PerformOperation(enumOperation.Calibrate, Nothing, Workflow_Run_2.runType.FullCalib)
                    End If

                    SetSubMenu(0)

                Case SubText(0, 1)
                    AppGlobals.WF_WARNING.RACK.runState = SubText(0, 1)
                    ' Cleared before the selector opens, so only a reply from this selector is
                    ' acted on.
                    dialogMessage = ""
                    fs = New Selector_Workflow
                    fs.LoadForm(Me, ListDisplay.EditFile)
                    Header_new.Hide()
                    fs.ShowDialog(Me)
                    fs = Nothing
                    Header_new.Show()
                    If dialogMessage <> "" Then
                        If dialogMessage.StartsWith(ListDisplay.EditFile.ToString.ToUpper & ":") Then
                            'Open with Editor
                            ManageOperation(enumOperation.Edit)
                        ElseIf dialogMessage.StartsWith(ListDisplay.RunFile.ToString.ToUpper & ":") Then
                            'Open in runmode
                            ManageOperation(enumOperation.Run)
                        End If
                    End If

                    SetSubMenu(0)

                Case SubText(0, 2)
                    'this line was added to prevent two overlapping collections of Saved_Relationship objects with repeats of inter-related tool ids.
                    'Which were causing incorrect graphics to be issued.
                    'Options at this stage include:
                    'rty and ensure that whenever tools are associated that previous version of the collection of relationships are removed first - note qCommands perform in a separate thread to the MainUI thread running graphics
                    'so commands which change the  file scanned (update DB) are asynchronous to the display of changes.
                    'Another option is to add a requested action to remove the Relationships collection after a delay of so many seconds.
                    SavedRelationships.Instance.Clear()

                    AppGlobals.WF_WARNING.RACK.runState = SubText(0, 2)
                    dialogMessage = ""
                    If SysData.UofW.Workflows.Count > 0 Then
                        fs = New Selector_Workflow
                        fs.LoadForm(Me, ListDisplay.RunFile)
                        Header_new.Hide()
                        fs.ShowDialog(Me)
                        fs = Nothing
                        Header_new.Show()
                        If dialogMessage <> "" Then
                            If dialogMessage.StartsWith(ListDisplay.RunFile.ToString.ToUpper & ":") Then
                                ManageOperation(enumOperation.Run)
                                ' PerformOperation refuses to run while this warning is set.
                                ' Resetting it here lets the next run attempt go ahead.
                                If AppGlobals.WF_WARNING.RACK.HasWarning(AppGlobals.WF_WARNING.RACK.WarningType.IncompatibleTools) Then
                                    dialogMessage = ""
                                    WF_WARNING.RACK.Reset(AppGlobals.WF_WARNING.RACK.WarningType.IncompatibleTools)
                                    Return
                                End If

                            End If

                        End If
                    End If

                Case SubText(1, 0)
                    Dim rackDeckForm = New Deck_Racks
                    rackDeckForm.Loadform(Me, Data_Display.Registered)
                    Header_new.Hide()
                    rackDeckForm.ShowDialog()
                    rackDeckForm = Nothing
                    Header_new.Show()
                Case SubText(1, 1)
                    Dim toolDeckForm = New Deck_Tools
                    toolDeckForm.LoadForm(Me, Nothing, Data_Display.Scanned)
                    Header_new.Hide()
                    toolDeckForm.ShowDialog()
                    toolDeckForm = Nothing
                    Header_new.Show()
                Case SubText(1, 2)
                    Dim accessoriesDeckForm = New Deck_Accessories
                    With accessoriesDeckForm
                        .LoadForm()
                        If Header_new IsNot Nothing Then Header_new.Hide()
                        .ShowDialog()
                        If Header_new IsNot Nothing Then Header_new.Show()
                    End With
                Case SubText(2, 0)
                    'service
                    DisplaySubSubmenu(0)
                Case SubText(2, 1)
                    'reports
                    If SubHlstyle(2, 1) = but_SimpleButton.eHLStyle.Normal Then DisplaySubSubmenu(1)

                Case SubText(2, 2)
                    'admin
                    DisplaySubSubmenu(2)

                Case "Settings"


                Case "Lock"

                Case "Unlock"

            End Select

        Catch ex As Exception

            ' Failures in any selected screen are only logged; the user is not told.
            Debug.WriteDebugError(ex)

        End Try


    End Sub

    ''' <summary>
    ''' Uses the shared EditWorkFlow and clears it afterwards, but only when nothing throws. The
    ''' success text is returned whenever no exception escapes; validation findings stay in the
    ''' Validation flags and wfValidator, not in the return value. An exception returns its text.
    ''' </summary>
    Public Function RunWorkflowValidationInBackground(Optional ByVal workflowName As String = "test", Optional ByVal saveValidationWFReports As Boolean = False) As String
        Try
            Dim thisWorkFlow As wfWorkflow = LoadWorkflowFromDB(workflowName)
            EditWorkFlow = thisWorkFlow

            CheckForVariableVolumes(EditWorkFlow.TaskGroups) 'Xceed check for variable volumes

            DoWorkflowValidation()
            If saveValidationWFReports Then

                Dim wfValidationRepotModel As New PresentationLayer.Models.WorkflowReportModel(New ApplicationLayer.WorkflowReports.WorkflowReportsController(New BusinessLayer.WorkflowReports.WorkflowReportsService()), New ApplicationLayer.Export.ExportController(New BusinessLayer.ExportService(False, "")))
                Dim myExportWorkflowReportResult = wfValidationRepotModel.ExportWorkflowReportToCSV(WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID)
            End If
            EditWorkFlow = Nothing
            Dim resultMsg As String = "Workflow Validated Successfully"
            Console.Write(resultMsg)
            Return resultMsg
        Catch ex As Exception
            Return ex.ToString
        End Try


    End Function

    ''' <summary>
    ''' Outside a Visual Studio run this throws at once and returns the exception text. The calling
    ''' thread is blocked while it polls every millisecond for the workflow thread to finish.
    ''' </summary>
    Public Function RunWorkflowWithOutGraphics(Optional ByVal workflowName As String = "test") As String
        Dim thisWorkFlow As wfWorkflow
        Try

            If Not AppGlobals.runningFromVisualStudio Then Throw New System.Exception("RunWorkflowWithOutGraphics Test - Can only be run in a development environment")


            thisWorkFlow = LoadWorkflowFromDB(workflowName)

            wrb = New BaseDeckForm
            wrb.LoadForm(thisWorkFlow)

            wr = New Workflow_Run_2

            With wr
                .LoadForm(thisWorkFlow, Workflow_Run_2.runType.Normal)
                If Common.Mode.IsDemo Then
                    .AddSimulationToolData()
                    CommonSettings.SimModeChanged = True
                End If
                .SetWorkflowController()

                ' validateMoves is True only while the workflow thread runs.
                validateMoves = True
                .ProcessWorkflow(False)

                Do
                    Threading.Thread.Sleep(1)
                Loop While Not IsNothing(wr) AndAlso wr.m_workflowController.RunThread.GetWorkflowThread.IsAlive


                validateMoves = False
                ' Never shown, the screen has no window: Close only disposes it and raises no
                ' FormClosing, so its closing handler is called to take its handlers off the routers.
                .Workflow_Run_2_FormClosing(Nothing, Nothing)
                .Close()
                .Dispose()
            End With


            If Not IsNothing(wr) Then
                wr.Close()
                wr.Dispose()
                wr = Nothing
            End If

            If Not IsNothing(wrb) Then
                wrb.Close()
                wrb.Dispose()
                wrb = Nothing
            End If


            Dim resultMsg As String = "Workflow Completed"
            Console.Write(resultMsg)
            Return resultMsg
        Catch ex As Exception
            Return ex.ToString
        End Try


    End Function

    ''' <summary>
    ''' Vortex mixer types and standard racks are reset before a run or edit. After the operation,
    ''' dialogMessage is read again, so an edit that ends with a run or calibration request is
    ''' carried out too.
    ''' </summary>
    Private Sub ManageOperation(ByVal opType As enumOperation)

        If opType = enumOperation.Run Or opType = enumOperation.Edit Then
            AppGlobals.VortexMixer.ResetTypes()
            AppGlobals.VortexMixer.ResetStdRacks()
        End If

        PerformOperation(opType, GetSplit(1, dialogMessage, ":", False))
        PerformRunRequest()
        If dialogMessage = "[<CALIBRATE>]" Then
            PerformOperation(enumOperation.Calibrate, Nothing, Workflow_Run_2.runType.FullCalib)
        End If

    End Sub

    ''' <summary>
    ''' Child screens report back through the shared dialogMessage string in the form
    ''' "&lt;LISTDISPLAY NAME IN UPPER CASE&gt;:&lt;workflow&gt;". For example, a reply of
    ''' "RUNFROMEDITOR:Mix" runs "Mix" as a saved workflow. The check order does not matter:
    ''' "RUNFROMEDITOR_UNSAVED:" never starts with "RUNFROMEDITOR:", because the character after the
    ''' name is "_" and not ":".
    ''' </summary>
    Private Sub PerformRunRequest()
        'all run/edit requests are passed back to here
        If dialogMessage.StartsWith(ListDisplay.RunFromEditor.ToString.ToUpper & ":") Then
            PerformOperation(enumOperation.Run, GetSplit(1, dialogMessage, ":", False), Workflow_Run_2.runType.FromEditor)
        ElseIf dialogMessage.StartsWith(ListDisplay.RunFromEditor_Unsaved.ToString.ToUpper & ":") Then
            PerformOperation(enumOperation.Run_Unsaved, GetSplit(1, dialogMessage, ":", False), Workflow_Run_2.runType.FromEditor)
        End If
    End Sub

    ''' <summary>
    ''' Dispatch is by the button text, which ShowSub_SubMenu copies from SubSubText. All sub-sub
    ''' entries in the Service, Records and Administration groups must differ from each other,
    ''' because the first matching Case wins. The audit entry is written before the chosen screen
    ''' opens.
    ''' </summary>
    Private Sub SubSubMenu_Click(ByVal sender As but_SimpleButton, ByVal e As System.EventArgs)

        AuditTrailsModel.ReportAction(EnumAuditEventType.Navigate, , EnumAuditEventLabel.SelectSubOptionFromList.ToString, MenuSelection, SubMenuSelection, sender.Text)
        sender.Refresh()
        Try

            Select Case sender.Text

                Case SubSubText(0, 0)
                    PerformOperation(enumOperation.Calibrate, Nothing)

                Case SubSubText(0, 1)
                    Dim instDeckForm = New Selector_Instructions
                    instDeckForm.LoadForm(Me, "")
                    Header_new.Hide()
                    instDeckForm.ShowDialog(Me)
                    instDeckForm = Nothing
                    Header_new.Show()

                Case SubSubText(0, 2)
                    Dim backUp_Selector = New Backup()
                    backUp_Selector.Loadform(Me)
                    Header_new.Hide()
                    backUp_Selector.ShowDialog(Me)
                    backUp_Selector = Nothing
                    Header_new.Show()

                Case SubSubText(0, 3)
                    Dim updateFiles = New Update_Manager()
                    updateFiles.LoadForm(Me)
                    Header_new.Hide()
                    updateFiles.ShowDialog(Me)
                    updateFiles = Nothing
                    Header_new.Show()

                    'Check for any accessory updates to import  
                    If Commands.Accessories.CheckForAccessoryUpdates Then
                        'Yes there are some - So update the accessoris and backup the results
                        Dim accessoryDeckForm = New Deck_Accessories
                        With accessoryDeckForm
                            .LoadForm()
                            If Header_new IsNot Nothing Then Header_new.Hide()
                            .ShowDialog()
                            If Header_new IsNot Nothing Then Header_new.Show()
                        End With
                    End If


                Case SubSubText(1, 0)
                    Dim ViewReports = New Selector_Reports()
                    ViewReports.LoadForm(Me)
                    Header_new.Hide()
                    ViewReports.ShowDialog(Me)
                    ViewReports = Nothing
                    Header_new.Show()

                Case SubSubText(1, 1)
                    Dim ViewAudit = New Viewer_AuditTrails()
                    ViewAudit.Loadform(Me)
                    Header_new.Hide()
                    ViewAudit.ShowDialog(Me)
                    ViewAudit = Nothing
                    Header_new.Show()

                Case SubSubText(1, 2)
                    Dim exporterForm = New Exporter()
                    exporterForm.Loadform(Me)
                    Header_new.Hide()
                    exporterForm.ShowDialog(Me)
                    exporterForm = Nothing
                    Header_new.Show()

                Case SubSubText(2, 0)
                    Dim userAccounts = New Editor_Users
                    userAccounts.LoadForm(Me)
                    Header_new.Hide()
                    userAccounts.ShowDialog(Me)
                    userAccounts = Nothing
                    Header_new.Show()

                Case SubSubText(2, 1)
                    Dim usertypes = New Editor_Permissions
                    With usertypes
                        .LoadForm()
                        Header_new.Hide()
                        .ShowDialog()
                    End With
                    usertypes = Nothing
                    Header_new.Show()

            End Select

        Catch ex As Exception
            Debug.WriteDebugError(ex)
        End Try


    End Sub

    Private Function CheckForVariableVolumes(ByVal taskGroups As wfTaskGroups) As Boolean
        Dim countOfEntries As Integer = 0

        For g = 0 To taskGroups.Count - 1
            For t As Integer = 0 To taskGroups(g).Tasks.Count - 1
                LoadVarsFromBank(taskGroups(g).Tasks(t), countOfEntries)
            Next
        Next

    End Function

    ''' <summary>
    ''' Only "Variable Dispense" tasks with a tool serial number are handled. A missing output or
    ''' aux group index disables "Variable Volumes". Otherwise one variable is made per object in
    ''' the output group: ObjectCount 3 gives VariableVolume_1 to VariableVolume_3, with the last
    ''' constructor argument stepping 1.201, 1.202, 1.203. Returns True if any variable was added.
    ''' </summary>
    Public Function LoadVarsFromBank(ByRef task As Tasks.Common.wfTaskBase, ByRef countOfEntries As Integer) As Boolean

        If task.BaseName <> "Variable Dispense" Then
            Return False
        Else
            If task.ToolSerialNo = "" Then Return False

            If task.ToolSerialNo = "" Or task.OutputGroupIndex < 1 Or task.AuxGroupIndex < 1 Then
                task.Variables("Variable Volumes").IsDisabled = True
                Return False
            End If

            'In the Task instance overwrite the value stored in the bank with the value from the last run - if its a variable run.
            'a Workflow full of variable volum task will require a method that may amend a lot of subsequent tasks - potentially affecting tools integrated to variable tools and racks...
            'We need to adjust the simulated rack version if the task is variable 
            Dim VarVolume As Decimal = 1.2
            Dim offset As String = ""
            Dim load As Boolean = False
            Dim qty As Integer = task.DeckGroups(task.OutputGroupIndex).ObjectCount - 1
            task.Variables("Variable Volumes").IsDisabled = False
            Dim maxVol As Single = 0
            ' The range upper limit comes from the current TaskTool when set, else from the task's
            ' tool class, and stays 0 when no tool class is chosen.
            If Not IsNothing(CommandBase.TaskTool) Then
                maxVol = CommandBase.TaskTool.ToolClass.MaxVolume
            ElseIf task.ToolClassID Is String.Empty Then
                'no cheking volumes cos no tool selected
            Else
                maxVol = SysData.UofW.ToolClasses.GetSingle(task.ToolClassID).MaxVolume
            End If

            For i = 0 To qty
                offset = "VariableVolume_" & (i + 1).ToString
                countOfEntries = i + 1
                VarVolume += 0.001D
                ' Existing variables are left as they are, so calling this again adds nothing.
                If Not task.Variables.Contains(offset) Then
                    task.Variables.Add(New Tasks.Common.wfTaskVariable(offset, EnumDataType.Integer, "Dispense Volume [Tube:" & (i + 1).ToString & "] ", 0, maxVol, 0, "µL", VarVolume))
                    task.Variables(offset).Value = task.Variables.LoadFromVariablesBank(offset)
                    If task.Variables(offset).Value = "" Then task.Variables(offset).Value = "0"
                    task.Variables(offset).UndoValue = task.Variables(offset).Value
                    ' The banked value is moved into the task and removed from the bank, so it is
                    ' loaded only once. An empty banked value becomes "0".
                    task.Variables.RemoveFromVariablesBank(offset)
                    task.Variables(offset).EditGroup = 1
                    load = True
                End If
            Next
            Return load
        End If

    End Function

#Region "Run/Edit Workflow"

    Public Enum enumOperation
        Edit
        Run
        Run_Unsaved
        Recovery
        Restore
        Calibrate
    End Enum

    ''' <summary>
    ''' Central entry for edit, recovery, run, restore and calibrate. For runs, the workflow is
    ''' loaded twice: once into the shared EditWorkFlow for validation, which is then set to
    ''' Nothing, and once as a fresh instance that is actually executed. Header_new is hidden while
    ''' each modal screen is open and shown again afterwards.
    ''' </summary>
    Sub PerformOperation(ByVal command As enumOperation, ByVal workflow_ID As String, Optional ByVal RunType As Workflow_Run_2.runType = Workflow_Run_2.runType.Normal)

        Select Case command

            Case enumOperation.Edit

                we = New Editor_Workflow
                TaskData.ToolLoad.Reset()
                we.LoadForm(workflow_ID, , Editor_Workflow.EditorMode.Edit)
                Header_new.Hide()
                we.ShowDialog()
                Header_new.Show()

            Case enumOperation.Recovery

                we = New Editor_Workflow
                we.LoadForm("~#recovery#~", , Editor_Workflow.EditorMode.Edit)
                Header_new.Hide()
                we.ShowDialog()
                Header_new.Show()

            Case enumOperation.Run, enumOperation.Run_Unsaved

                ' ProcessMode is put back to originalMode only on the incompatible-tools exit.
                ' Every other path leaves it at Run, or at Validate if validation ran.
                Dim originalMode = CommandBase.ProcessMode
                CommandBase.ProcessMode = EnumProcessMode.Run
                AppGlobals.WF_WARNING.RACK.runState = "Run"

                If AppGlobals.WF_WARNING.RACK.HasWarning(AppGlobals.WF_WARNING.RACK.WarningType.IncompatibleTools) Then
                    SysTools.WaitDisplay(Me, False)
                    Dim warningMsg As String = WF_WARNING.RACK.MakeMessage(AppGlobals.WF_WARNING.RACK.WarningType.IncompatibleTools)
                    Messages.DispMsg(warningMsg, "OK", Me)
                    dialogMessage = ""
                    CommandBase.ProcessMode = originalMode
                    Exit Select
                End If

                ' PreRunValidationCompleted lets an earlier validation stand in for this one, but
                ' only once. The Else branch clears it, so the next run validates again.
                If Not Validation.PreRunValidationCompleted Then

                    Dim stringMessages As New List(Of String)

                    Try


                        ' The graphics router handler is attached only while the workflow loads.
                        ' Graphics commands raised during loading are drawn on this form. Removing
                        ' the handler straight after keeps repeated runs from adding a second
                        ' subscription.
                        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
                        EditWorkFlow = LoadWorkflow(command, workflow_ID)
                        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand

                        ' The load stops (HasLoadErrors) when a missing tool was reported and the user went back to
                        ' the main menu, or when no substitute exists: the user was told, no validation follows.
                        If EditWorkFlow.HasToolConformanceExpiryError OrElse (EditWorkFlow.HasLoadErrors AndAlso AppGlobals.missingRegisteredTools.Count > 0) Then
                            'Do not allow the run - stay in editing mode
                            Exit Select
                        End If


                        SysTools.WaitDisplay(Me, True, "Validating Workflow... " & Environment.NewLine & GetSplit(1, Msg.dialogMessage, ":", False) & Environment.NewLine & " ")

                        CheckForVariableVolumes(EditWorkFlow.TaskGroups) 'Xceed check for variable volumes
                        stringMessages = DoWorkflowValidation()

                    Catch ex As Exception
                        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
                        ' DoVolumeValidation sets Errorsfound before it rethrows. A failure inside
                        ' validation therefore lands in the error dialog below instead of
                        ' escaping. Any other exception, thrown while Errorsfound is still False,
                        ' propagates to the caller.
                        If Not Validation.Errorsfound Then Throw
                    End Try

                    If Validation.Errorsfound = True Or stringMessages.Count > 0 Or EditWorkFlow.HasErrors = True Or EditWorkFlow.LoadError <> String.Empty Then

                        SysTools.WaitDisplay(wrb, False)

                        Dim errorMsg As String = $"Pre-Run Workflow Validation failed.{Environment.NewLine}The workflow contains errors or has been previously saved with errors."

                        Messages.DispMsg($"{errorMsg}{Environment.NewLine}{Environment.NewLine}Press 'OK' to open and edit the workflow", "OK|Cancel", Me)

                        If Msg.dialogReply = DialogResult.OK Then

                            we = New Editor_Workflow
                            we.LoadForm(EditWorkFlow.Name, , Editor_Workflow.EditorMode.Edit)
                            Header_new.Hide()
                            we.ShowDialog()
                            Header_new.Show()

                        Else
                            SysTools.WaitDisplay(Me, False)
                        End If

                        Exit Select
                    End If

                    ' DoWorkflowValidation clears this flag first, and only DoVolumeValidation
                    ' sets it True. When the deck connection is not STATE_OK, validation is
                    ' skipped, the flag stays False and the run is refused here.
                    If Validation.WorkflowValidationCompleted = False Then
                        RunCommands.DispMsgWorkflowValidationNotSuccessful(Me.Owner)
                        Exit Select
                    End If

                    EditWorkFlow = Nothing
                Else
                    Validation.PreRunValidationCompleted = False
                End If

                SysTools.WaitDisplay(Me, True, "Preparing Workflow... " & Environment.NewLine & GetSplit(1, Msg.dialogMessage, ":", False) & Environment.NewLine & " ")

                AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
                Dim thisWorkFlow As wfWorkflow = LoadWorkflow(command, workflow_ID)
                RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand

                SysTools.WaitDisplay(Me, False)

                If thisWorkFlow.LoadError <> String.Empty Then
                    Messages.DispMsg(Messages.Return_WF_ErrorMsg(workflow_ID, thisWorkFlow.LoadError), "OK", Me)
                ElseIf ToolLoad.AllToolsFound = False Then

                    we = New Editor_Workflow
                    we.LoadForm(thisWorkFlow.Name, thisWorkFlow, Editor_Workflow.EditorMode.Edit)
                    Header_new.Hide()
                    we.ShowDialog()
                    Header_new.Show()

                Else

                    'prevent run until user decides what to do with tool warning
                    If AppGlobals.WF_WARNING.RACK.HasWarning(AppGlobals.WF_WARNING.RACK.WarningType.IncompatibleTools) Then
                        Exit Select
                    End If
                    Header_new.Hide()
                    RunCommands.Execute_Run(Me, thisWorkFlow, RunType)
                    Header_new.Show()

                End If

            ' workflow_ID is the key of an incomplete run. Its stored XML is written to the
            ' restored workflow path and loaded under that file name without ".Xml". The Replace
            ' is case-sensitive, so "Run.Xml" becomes "Run" but "Run.xml" is left unchanged.
            Case enumOperation.Restore

                Dim incompleteWFRun As DbWorkflowRun = WFData.UofW.WfRun.GetSingle(workflow_ID)

                Dim incompleteWFName As String = Replace(DBRestoredWFFileName, ".Xml", "")
                Dim restoredWFPath = DBRestoredWFFilePath

                SysTools.WaitDisplay(Me, True, $"Restoring the workflow: {incompleteWFRun.WorkflowName}...")

                DbXML.DbXMLToFile(workflow_ID, restoredWFPath)

                SysTools.WaitDisplay(Me, True, $"Preparing the restored workflow: {incompleteWFRun.WorkflowName}...")

                AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
                Dim thisWorkFlow As wfWorkflow = RunCommands.Load_Workflow_Run(incompleteWFName)
                RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand

                ' The tool the failed run left on the head goes back to its slot (over the workflow's
                ' racks, at the settings' tool rack) before the run scans the tools; what it holds is
                ' emptied by the failed task's settings, as after a stop
                CommandBase.LoadSettings()
                Dim failedTask = thisWorkFlow.TaskGroups.SelectMany(Function(g) g.Tasks).FirstOrDefault(Function(t) Not t.Completed)
                If failedTask IsNot Nothing Then CommandBase.taskVariables = failedTask.LoadTaskVariables()
                WF_RUN_TIME.WorkflowRunTimeData.WorkflowRunID = incompleteWFRun.WorkflowRunID
                SysRecovery.Instance.DoCrashRecovery()
                SysTools.WaitDisplay(Me, False)

                Header_new.Hide()
                RunCommands.Execute_Run(Me, thisWorkFlow, Workflow_Run_2.runType.Restored)
                Header_new.Show()

            Case enumOperation.Calibrate

                SysTools.WaitDisplay(Me, True, "Initialising System Calibration...")

                cd = New Deck_Calibrate
                ' When LoadForm fails, the form's closing handler is called directly to clean up,
                ' and the form is never shown. FullCalib is the only run type that asks for full
                ' calibration.
                If Not cd.LoadForm(Nothing, RunType = Workflow_Run_2.runType.FullCalib) Then
                    cd.Deck_Calibrate_New_FormClosing(Nothing, Nothing)
                    SysTools.WaitDisplay(Me, False)
                    FrmDialog.DisplayMessage("Could not connect to the daltaRa" & vbCrLf & "Please ensure it is switched on" & vbCrLf &
                                             "and either the USB cable is connected or BlueTooth is active")
                    FrmDialog.ShowDialog(Me)
                    Exit Select

                End If
                Header_new.Hide()
                cd.ShowDialog()
                Header_new.Show()

        End Select

    End Sub

    ''' <summary>
    ''' Run_Unsaved ignores workflow_ID and loads the unsaved run workflow.
    ''' </summary>
    Private Function LoadWorkflow(ByVal command As enumOperation, ByVal workflow_ID As String) As wfWorkflow

        If command <> enumOperation.Run_Unsaved Then
            Return RunCommands.LoadWorkflowFromDB(workflow_ID)
        Else
            Return RunCommands.Load_Workflow_Run("")
        End If

    End Function

    ''' <summary>
    ''' Validation entry point. Every task is first retyped: a group holding one task is marked
    ''' TaskGroupIncomplete, larger groups TaskGroupPart. One Group_Data per group is then appended
    ''' to SysGroupData, with MaxTasks set to the highest task index; a group of 4 tasks gives
    ''' MaxTasks 3. SysGroupData is not cleared here. The retyping happens even when the deck
    ''' connection then fails.
    ''' </summary>
    Function DoWorkflowValidation() As List(Of String)

        Validation.WorkflowValidationCompleted = False

        For Each taskgroup As wfTaskGroup In EditWorkFlow.TaskGroups

            Dim entryCount As Integer = taskgroup.Tasks.Count
            For Each tsk As Tasks.Common.wfTaskBase In taskgroup.Tasks
                If entryCount = 1 Then
                    tsk.TaskType = EnumTaskType.TaskGroupIncomplete
                Else
                    tsk.TaskType = EnumTaskType.TaskGroupPart
                End If
            Next


            Dim tgd As New Group_Data
            tgd.GroupIndex = taskgroup.GroupNo
            tgd.MaxTasks = taskgroup.Tasks.Count - 1
            SysGroupData.Add(tgd)
        Next

        Dim workflowMessages As New List(Of String)

        Dim connectionResult = ConnectToDaltara(mustBeFPGA:=True, mustHaveStartupTasks:=False, mustTakeAndLog_ID:=False, delayConnection:=True, raiseGetInfoRequestNow:=True, adjustForm_21_CFR:=True)

        ' When not connected, an empty message list is returned and WorkflowValidationCompleted
        ' stays False. Callers must check that flag, not the list, to know whether validation ran.
        If connectionResult <> EnumDeckState.STATE_OK Then
            'If we are not connected to the deck then dont run validation
            Return workflowMessages
        Else
            eStopWatch.m_isRunMode = False
            DoValidation()


            'No rack charges are effected
            Dim objectCollectionofRacks As List(Of DbRack) = EditWorkFlow.Convert_WfRacks_To_DBRacks(EditWorkFlow.WFRacks, False)
            workflowMessages = RunCommands.RackInterferences(-1, objectCollectionofRacks, True)

            DoVolumeValidation()

            Return workflowMessages
        End If


    End Function

    ''' <summary>
    ''' Runs only when no earlier errors were found and the workflow loaded without error. Otherwise
    ''' it returns quietly and WorkflowValidationCompleted stays False. Any exception sets
    ''' Errorsfound to True before rethrowing, which PerformOperation relies on.
    ''' </summary>
    Sub DoVolumeValidation()
        Try
            If Not Validation.Errorsfound Then

                If EditWorkFlow.LoadError = String.Empty Then
                    ActiveWorkFlow = EditWorkFlow

                    SetToolInheritanceInfo(EditWorkFlow)
                    wfValidator.Instance.AdjustGroupQty(EditWorkFlow)
                    ' Errorsfound is overwritten from the validator status, but Warningsfound and
                    ' Infofound are only ever switched on here, never back off.
                    Validation.Errorsfound = wfValidator.Validation_Status.SelectMany(Function(row) row).Any(Function(obj) obj.HasErrors)

                    If Validation.Warningsfound = False Then
                        Validation.Warningsfound = wfValidator.Validation_Status.SelectMany(Function(row) row).Any(Function(obj) obj.HasWarnings)
                    End If
                    If Validation.Infofound = False Then
                        Validation.Infofound = wfValidator.Validation_Status.SelectMany(Function(row) row).Any(Function(obj) obj.HasInfo)
                    End If

                    ' Validation runs through a new Workflow_Run_2 held in the shared wr, with
                    ' ProcessMode set to Validate. The completion flag is set only after
                    ' StartValidation returns without throwing.
                    wr = New Workflow_Run_2


                    wr.SetWorkflowController()
                    CommandBase.ProcessMode = EnumProcessMode.Validate
                    wr.ResetCommandBase()

                    wr.m_workflowController.StartValidation()
                    ' What the volume check found (VolData's markers) is listed with the task checks.
                    Validation.DoValidation(keepVolumeData:=True)
                    Validation.WorkflowValidationCompleted = True
                End If
            End If
        Catch ex As Exception

            Validation.Errorsfound = True
            Throw

        End Try

    End Sub

    ''' <summary>
    ''' A restore file for a run not found in the reports database is deleted silently. No deletes
    ''' it, and any other reply returns the workflow ID for restoring.
    ''' </summary>
    Public Function CheckFor_RWF() As String
        Dim rwfFileLocation As String = RestoredWorkflowDataFilePath

        If IO.File.Exists(rwfFileLocation) Then
            'change the rwf. ini file contents into a dbworkflowrun object and add it to the reports db

            Dim WorkflowID As String = WFRunRestore.WorkflowID()

            WFData.OpenDatabase("WFRunDataBase")
            Dim incompleteWFRunDb As DbWorkflowRun = WFData.UofW.WfRun.GetSingle(WorkflowID)

            If Not IsNothing(incompleteWFRunDb) Then
                Dim Warning As String = "It appears the previously run Workflow '" & incompleteWFRunDb.WorkflowName & "' did not complete correctly" & ControlChars.NewLine & _
             "The system can attempt to complete the workflow from a restore point" & ControlChars.NewLine & _
             "Do you want the system to attempt completing this workflow now"


                FrmDialog.DisplayMessage(Warning, "No|Yes", Me, "Selecting 'No' will delete the restore information", , , True)
                FrmDialog.ShowDialog()
                If Msg.dialogReply = DialogResult.No Then
                    IO.File.Delete(rwfFileLocation)
                    Return String.Empty
                End If

                Return WorkflowID

            Else
                IO.File.Delete(rwfFileLocation)
            End If

        End If

        Return String.Empty
    End Function


#End Region

#Region "Timers/Animation"

    ''' <summary>
    ''' Same pattern as ShowSubMenu, but with four button slots, a 5 ms delay per step, vertical
    ''' steps of sn(40) and sn(4) horizontal steps. startingY is the sub button's Top, which is
    ''' sn(230) after ShowSubMenu.
    ''' </summary>
    Private Sub ShowSub_SubMenu(ByVal Main As Integer, ByVal SubMenu As Integer, ByVal ShowMenu As Boolean, Optional ByVal multiselect As Boolean = False)

        Dim Opening As Boolean = True
        Dim MyTimerPeriod As Integer = sn(40)
        Dim MyAnimSteps As Integer = sn(4)
        Dim Scope_Down As Integer = sn(10)
        Dim Delay As Integer = 5

        startingX = But_SubMenu(SubMenu).Left
        startingY = But_SubMenu(SubMenu).Top
        EndingY = sn(360)

        ' Service, with four entries, uses the five-gutter spacing. Records and Administration use
        ' the sub menu's three-gutter spacing so their buttons line up under the sub menu. Taking
        ' a page 840 wide: Service gives 10, 218, 426 and 634. The others give 62, 322, 582 and
        ' 842, and the fourth slot is off the page but has no text, so it stays hidden.
        Dim xResult As Integer = CInt(IIf(SubMenu = 0, SubSubMenu_Gutter, SubMenu_Gutter))

        For i As Integer = 0 To 3
            EndingX(i) = (i + 1) * xResult + i * But_SubSubMenu(i).Width
        Next i

        Select Case ShowMenu  '////// Immediate command
            Case False
                For i As Integer = 0 To 3
                    ' From Service at Left 62, the steps are (10 - 62) / 4 = -13, then 39, 91 and
                    ' 143. These reverse exactly to the slots.
                    MoveDist(i) = ((startingX - EndingX(i)) / MyAnimSteps)
                Next i


                For i As Integer = 0 To MyAnimSteps - 1
                    Threading.Thread.Sleep(Delay)

                    But_SubSubMenu(0).Left += MoveDist(0)
                    But_SubSubMenu(1).Left += MoveDist(1)
                    But_SubSubMenu(2).Left += MoveDist(2)
                    But_SubSubMenu(3).Left += MoveDist(3)
                    MenuPage.Update()
                Next i

                ' Taking sn(n) = n, this visits 360, 320, 280 and 240 and stops short of 230. The
                ' buttons are hidden straight after.
                For i As Integer = EndingY To startingY Step -MyTimerPeriod
                    Threading.Thread.Sleep(Delay)

                    But_SubSubMenu(0).Top = i
                    But_SubSubMenu(1).Top = i
                    But_SubSubMenu(2).Top = i
                    But_SubSubMenu(3).Top = i

                    MenuPage.Update()
                Next i

                For j As Integer = 0 To 3
                    But_SubSubMenu(j).Visible = False
                Next

                'reset State and visibilty of sub buttons...
                For j As Integer = 0 To 2
                    ' Closing a sub-sub menu re-enables all three sub buttons, whatever SetSubMenu
                    ' decided earlier.
                    But_SubMenu(j).Enabled = True 'enable sub buttons
                    But_SubMenu(j).HLState = False
                Next

                MenuPage.Update()

            Case Opening
                For i As Integer = 0 To 3
                    If i = SubMenu Then ' show subSubMenu buttons for selected subMenu button
                        But_SubMenu(i).HLState = True
                        But_SubMenu(i).Enabled = True
                    Else
                        If Not multiselect Then But_SubSubMenu(i).Enabled = False
                        But_SubSubMenu(i).HLState = False
                    End If
                Next i

                'determine sub menu items to be shown, then optimal animation
                'questions start to arise when buttons don't line up with gutters -
                'when root drawing item positions from ratios there are bound to be issues.

                For i As Integer = 0 To 3
                    With But_SubSubMenu(i)
                        .Text = SubSubText(SubMenu, i)
                        .BringToFront()
                        If .Text <> String.Empty Then
                            .Left = startingX
                            .Top = startingY
                            .Tag = But_SubSubMenu(i).Text
                            .Image = SubSubMenuImage(SubMenu, i)
                            .Visible = True
                            .HelpIndex = SubSubHelpIndex(SubMenu, i)
                            .AuthTask = SubSubAuthLevel(SubMenu, i)
                            .HLStyle = SubSubHlstyle(SubMenu, i)

                            MoveDist(i) = ((EndingX(i) - startingX) / MyAnimSteps)
                        Else
                            .Visible = False
                        End If
                    End With
                Next
                'sub sub menu close - under the sub menu items

                For i As Integer = startingY To EndingY Step MyTimerPeriod
                    Threading.Thread.Sleep(Delay)
                    But_SubSubMenu(0).Top = i
                    But_SubSubMenu(1).Top = i
                    But_SubSubMenu(2).Top = i
                    But_SubSubMenu(3).Top = i
                    MenuPage.Update()
                Next i

                ' The stepped loop visits 230, 270, 310 and 350, because 390 would pass 360. This
                ' snap puts the buttons on EndingY.
                But_SubSubMenu(0).Top = EndingY
                But_SubSubMenu(1).Top = EndingY
                But_SubSubMenu(2).Top = EndingY
                But_SubSubMenu(3).Top = EndingY
                MenuPage.Update()

                For i As Integer = 0 To MyAnimSteps - 1
                    Threading.Thread.Sleep(Delay)
                    But_SubSubMenu(0).Left += MoveDist(0)
                    But_SubSubMenu(1).Left += MoveDist(1)
                    But_SubSubMenu(2).Left += MoveDist(2)
                    But_SubSubMenu(3).Left += MoveDist(3)

                    MenuPage.Update()
                Next i

        End Select
        Timer_Animation.Enabled = False

    End Sub

#End Region

    Private Sub Timer_Animation_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_Animation.Tick
        AnimReady = True
    End Sub

#Region "- Properties / Methods -"

    ''' <summary>
    ''' Startup order: show and fade in, close the splash screen, check database size (and exit if
    ''' over the limit), check disk space, then log in. ShowLoginMsg does not return until a user is
    ''' logged in. After that come the database error prompt, the settings import comparison, the
    ''' qualification warnings, accessory updates, the test-software warning, and recovery and the
    ''' installation guide in Startup.
    ''' </summary>
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Show()

        Me.Visible = True

        Transition.fade_in(Me)
        SetPos(Me)

        Activate()
        Me.Refresh()

        SplashScreen1.Close()
        SplashScreen1.Dispose()

        ' A non-empty result names a database over 95% of capacity, and the user has already been
        ' told the software will exit. Environment.Exit skips FormClosing.
        If ValidateDatabaseCapacities().Length > 0 Then
            'Software Should already be closing due to major database issue.
            Environment.Exit(0)
        End If

        CheckLocalHardDriveCapacity()
        ShowLoginMsg()
        ManageDatabaseError()

        'Call the ImportService for Settings changes
        Dim importService As New ImportService
        Dim importController As New ImportController(importService)
        Dim settingsChangedResult As Tuple(Of String, DataTable)

        settingsChangedResult = importController.CheckForSettingsChanges()

        'If the Settings databases are different between ExportDB and daltaRaDB databases


        If Not IsNothing(settingsChangedResult) Then
            'Settings Warning message needs to show
            FrmDialog.DisplayMessage(Warning_message:=settingsChangedResult.Item1, Rightbutton_caption:="OK",
                                      detailsTable:=settingsChangedResult.Item2)
            FrmDialog.ShowDialog(Me)
        Else
            'Do Nothing...
        End If

        If Data.SysData.UofW.Settings.GetSingle("Qualification_Checks").BoolValue Then
            DoQualificationChecks()
        End If


        If Commands.Accessories.CheckForAccessoryUpdates() Then
            Dim accessoryDeckForm = New Deck_Accessories
            With accessoryDeckForm
                .LoadForm()
                If Header_new IsNot Nothing Then Header_new.Hide()
                .ShowDialog()
                If Header_new IsNot Nothing Then Header_new.Show()
            End With
        End If

        Helpers.ManageTestSoftwareUsageWarning(Me)

        Startup()
        BringToFront()

        ' Tool-engaged message commands are routed to this form only from here on. Load runs once
        ' per form instance, so this handler is added once.
        AddHandler wfGraphicRouter.MessageCommands, AddressOf OnMessageCommand_DisplayToolEngagedMessage

    End Sub

    ''' <summary>
    ''' Continuing needs two confirmations. Any reply other than "Exit Software" continues, compared
    ''' in upper case.
    ''' </summary>
    Private Sub ManageDatabaseError()
        Dim DatabaseErrorMessage As String

        If SoftwareUpdateHandler.DatabaseErrorFileExists Then
            Dim lEn = Environment.NewLine

            DatabaseErrorMessage = Messages.ShowMessage("DATABASE ERROR" & lEn & lEn &
                                                        "A Database Error has been detected." & lEn &
                                                        "The Database structure does not seem to be altered, so for now you have the option to continue." & lEn &
                                            "However, this is NOT recommended as it could cause further errors or data loss." & lEn & lEn &
                                            "Please contact Tech Support before continuing." & lEn & lEn,
                                            "Exit Software|Continue",
                                            Me)

            If DatabaseErrorMessage.ToUpper = "EXIT SOFTWARE" Then
                Environment.Exit(0)
            Else
                DatabaseErrorMessage = Messages.ShowMessage("DATABASE ERROR" & lEn & lEn &
                                            "Are you sure you wish to continue using the software?" & lEn & lEn,
                                            "Exit Software|Yes Continue",
                                            Me)

                If DatabaseErrorMessage.ToUpper = "EXIT SOFTWARE" Then
                    Environment.Exit(0)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' A qualification counts as confirmed only when its value is exactly "1". The missing ones are
    ''' listed in the order IQ, PQ, OQ. For example, missing IQ and OQ gives "The Installation
    ''' Qualification and Operational Qualification require confirmation."
    ''' </summary>
    Private Sub DoQualificationChecks()

        'Scan for Settings registered qualifications
        Dim Setting_IQ = Data.SysData.UofW.Settings.GetSingle("IQ_Confirm_Check")
        Dim Setting_PQ = Data.SysData.UofW.Settings.GetSingle("PQ_Confirm_Check")
        Dim Setting_OQ = Data.SysData.UofW.Settings.GetSingle("OQ_Confirm_Check")

        Dim qualificationWaramings As New List(Of String)

        If Setting_IQ.Value <> "1" Then qualificationWaramings.Add("Installation Qualification")
        If Setting_PQ.Value <> "1" Then qualificationWaramings.Add("Performance Qualification")
        If Setting_OQ.Value <> "1" Then qualificationWaramings.Add("Operational Qualification")

        Dim waramingText = ""
        If qualificationWaramings.Count = 3 Then
            waramingText = String.Format("{0}, {1} and {2}", qualificationWaramings(0), qualificationWaramings(1), qualificationWaramings(2))
        ElseIf qualificationWaramings.Count = 2 Then
            waramingText = String.Format("{0} and {1}", qualificationWaramings(0), qualificationWaramings(1))
        ElseIf qualificationWaramings.Count = 1 Then
            waramingText = String.Format("{0}", qualificationWaramings(0))
        End If

        If waramingText <> "" Then

            Dim Warning As String = String.Format("The {0} require confirmation. ", waramingText) &
                                     ControlChars.NewLine &
                                     ControlChars.NewLine &
                                     "Please note that you may not be able to run or edit approved workflows if these qualifications are not confirmed." &
                                     ControlChars.NewLine &
                                     "Go to 'Options -> Settings -> 21 CFR Part 11' to confirm the required qualifications."

            FrmDialog.DisplayMessage(Warning_message:=Warning)
            FrmDialog.ShowDialog(Me)


        End If

    End Sub

    ''' <summary>
    ''' Always checks drive C:, because the root of "C:\\Windows" is C:\. The limit is 5,000,000,000
    ''' bytes, about 4.66 GiB.
    ''' </summary>
    Private Sub CheckLocalHardDriveCapacity()

        Dim currentDrivePathRoot As String = Directory.GetDirectoryRoot("C:\\Windows")
        Dim systemDrive As New DriveInfo(currentDrivePathRoot)
        Dim remainingSpace As Int64 = systemDrive.AvailableFreeSpace

        If remainingSpace < 5000000000 Then
            Dim Warning As String = String.Format("Low Disk Space Warning{0}{0}Drive C: has less than 5GB available.{0}Drive maintenance is required.{0}{0}Click OK to continue.", ControlChars.NewLine)
            FrmDialog.DisplayMessage(Warning_message:=Warning)
            FrmDialog.ShowDialog(Me)
        End If

    End Sub

    Private Function ValidateDatabaseCapacities() As String

        Try
            'Check that the databases havent exceeded Capacity

            'Calculate the max database size (just under 4 gig)
            Dim maxDatabaseSize As Single = 4.189184E+9F
            Dim exceededThresholdForCriticalStateToBeEntered As Single = 0.9 'first load the user with a warning message
            Dim exceedThresholdToCauseSoftwareToExit As Single = 0.95

            ' Taking maxDatabaseSize as 4,189,184,000 bytes, the exit limit at 95% is about
            ' 3,979,724,800 bytes and the warning limit at 90% about 3,770,265,600.
            Dim maxDaltaraDatabaseSize As Single = maxDatabaseSize * exceedThresholdToCauseSoftwareToExit
            Dim maxAuditTrailsDatabaseSize As Single = maxDatabaseSize * exceedThresholdToCauseSoftwareToExit
            Dim maxReportsDatabaseSize As Single = maxDatabaseSize * exceedThresholdToCauseSoftwareToExit

            Dim currentDaltaraDatabaseSize As Single = GetDBSize(daltaRaSpecialFolders.DatabaseFolder, "daltaRa.sdf")
            Dim currentAuditTrailsDatabaseSize As Single = GetDBSize(daltaRaSpecialFolders.AuditTrailsDatabaseFolder, "daltaRaAuditTrails.sdf")
            Dim currentReportsDatabaseSize As Single = GetDBSize(IO.Path.Combine(daltaRaSpecialFolders.ProgramDataFolder, "Reports"), "WFRunDataBase.sdf")

            Dim percentageExceeded As Single = exceedThresholdToCauseSoftwareToExit * 100
            Dim fullDatabaseName As String = String.Empty

            ' Only the first database over the exit limit is named, checked in the order daltaRa,
            ' Audit Trails, Workflow Reports. Returning its name makes Main_Load exit.
            If currentDaltaraDatabaseSize > maxDaltaraDatabaseSize Then
                fullDatabaseName = "daltaRa"
            ElseIf currentAuditTrailsDatabaseSize > maxAuditTrailsDatabaseSize Then
                fullDatabaseName = "Audit Trails"
            ElseIf currentReportsDatabaseSize > maxReportsDatabaseSize Then
                fullDatabaseName = "Workflow Reports"
            End If

            If fullDatabaseName <> String.Empty Then
                ShowDBFullMsg(String.Format("ERROR{1}{1}The {2} Database has exceeded {0:N0}% of its capacity.{1}Database maintenance is required.{1}{1}Please contact Tech Support.{1}{1}Click OK to exit the software.", percentageExceeded, vbNewLine, fullDatabaseName), "OK")
                Return fullDatabaseName
            End If

            maxDaltaraDatabaseSize = maxDatabaseSize * exceededThresholdForCriticalStateToBeEntered
            maxAuditTrailsDatabaseSize = maxDatabaseSize * exceededThresholdForCriticalStateToBeEntered
            maxReportsDatabaseSize = maxDatabaseSize * exceededThresholdForCriticalStateToBeEntered
            percentageExceeded = exceededThresholdForCriticalStateToBeEntered * 100
            Dim warningMessage As String = "WARNING{1}{1}The {2} Database has exceeded {0:N0}% of its capacity.{1} Database maintenance is recommended.{1}{1}Click OK to continue."
            ' Each database over 90% gets its own warning dialog, and startup then continues.
            If currentDaltaraDatabaseSize > maxDaltaraDatabaseSize Then
                ShowDBFullMsg(String.Format(warningMessage, percentageExceeded, vbNewLine, "daltaRa"), "OK")
            End If
            If currentAuditTrailsDatabaseSize > maxAuditTrailsDatabaseSize Then
                ShowDBFullMsg(String.Format(warningMessage, percentageExceeded, vbNewLine, "Audit Trails"), "OK")
            End If
            If currentReportsDatabaseSize > maxReportsDatabaseSize Then
                ShowDBFullMsg(String.Format(warningMessage, percentageExceeded, vbNewLine, "Workflow Reports"), "OK")
            End If

        Catch ex As Exception
            ' A missing database folder throws inside GetDBSize and ends up here. The check then
            ' returns "" and startup continues.
            SysDebug.WriteDebugWarning("Database Capacity Check Failed:\n" & ex.Message)
        End Try
        Return ""

    End Function

    Private Sub ShowDBFullMsg(ByVal message As String, Optional ByVal buttons As String = "OK")
        FrmDialog.DisplayMessage(Warning_message:=message, Rightbutton_caption:=buttons)
        FrmDialog.ShowDialog(Me)


    End Sub
    ''' <summary>
    ''' A missing file gives 0, which never reaches either limit.
    ''' </summary>
    Private Function GetDBSize(path As String, dbName As String)
        Dim dir As New DirectoryInfo(path)
        For Each file As FileInfo In dir.GetFiles()
            If file.Name = dbName Then Return file.Length
        Next

        Return 0
    End Function

    ''' <summary>
    ''' A recovered workflow is offered before the installation guide. The guide is shown once: its
    ''' setting is saved as "0" and the header is drawn now. ConnectEachPage takes the connection
    ''' state at this moment.
    ''' </summary>
    Public Sub Startup()

        'Check To See If a Workflow Was Recovered On Software Start up
        'We shall need to check if the software was closed during the most recent workflow edit
        RecoveredWorkFlowFound = CheckForRecoveredWorkflow()

        If Not IsNothing(RecoveredWorkFlowFound) Then
            DisplayRecoveryWorkflowPanel()
        End If

        'A workflow run that did not complete can be finished from its restore point
        Dim failedRunID As String = CheckFor_RWF()
        If failedRunID <> String.Empty Then PerformOperation(enumOperation.Restore, failedRunID)


        Dim s As DbSettingRepository = Data.SysData.UofW.Settings
        Dim settingClass As DbSetting = s.GetSingle("ShowInstallationGuide")

        If settingClass.BoolValue Then 'true
            Viewer_Instructions.LoadForm(Me, "Installation Procedure")
            Viewer_Instructions.ShowDialog(Me)
            settingClass.Value = "0"
            s.SaveChanges()
            DrawHeader_New("Main Menu")
        End If
        settingClass = Nothing

        'Test if daltaRa6 version of firmware is running and queue a query to see if PQs were completed
        If Commands.ScanRacksCommands.Instance.FirmwarePollingAvailable Then
            Commands.ScanRacksCommands.Instance.SetFirmwareRFIDPolling(0, 50)
        End If


        RunCommands.ConnectEachPage = daltaRaSampler.Instance.IsConnected

    End Sub

#End Region

#Region "Failed Workflow"

    ''' <summary>
    ''' The start and end times are stored as ticks. New Date(ticks) has an unspecified Kind, which
    ''' ToLocalTime treats as UTC. The passed run is disposed here, so callers must not use it
    ''' afterwards.
    ''' </summary>
    Private Sub ShowFailedWorkflowReport(ByVal incompleteWFRun As DbWorkflowRun)

        Dim wfRunItem As New FileList.WorkflowRunListItem

        With wfRunItem
            .WorkflowID = incompleteWFRun.WorkflowID
            .WorkflowName = incompleteWFRun.WorkflowName
            .WorkflowRunID = incompleteWFRun.WorkflowRunID
            .UserAccountID = incompleteWFRun.UserAccountID
            .StartTime = New Date(incompleteWFRun.StartTime).ToLocalTime
            .EndTime = New Date(incompleteWFRun.EndTime).ToLocalTime
            .AuditLog = incompleteWFRun.AuditLog
            .SearchLastModifiedDate = Now()
        End With

        wfr = New Viewer_WorkflowReports()
        wfr.Loadform(Me, wfRunItem, True)
        Header_new.Hide()
        wfr.ShowDialog()
        wfr = Nothing
        Header_new.Show()
        incompleteWFRun.Dispose()
        incompleteWFRun = Nothing
        wfRunItem = Nothing

    End Sub

#End Region

    Private Sub Main_LocationChanged(sender As Object, e As EventArgs) Handles Me.LocationChanged

    End Sub

    Private Sub Main_MaximumSizeChanged(sender As Object, e As EventArgs) Handles Me.MaximumSizeChanged

    End Sub
    ''' <summary>
    ''' The form is repositioned every time it becomes visible.
    ''' </summary>
    Private Sub Main_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then SetPos(Me)
    End Sub

    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As System.EventArgs) Implements iFormDisplay_New.PageMenu_Click_New


    End Sub

    ''' <summary>
    ''' Main_Load disposes the splash screen. Accessing SplashScreen1 through its default instance
    ''' after that yields a new form.
    ''' </summary>
    Public Function GetSplashScreen() As SplashScreen1
        Return SplashScreen1
    End Function

End Class
