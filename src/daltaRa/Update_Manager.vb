Imports System.ComponentModel
Imports daltaRa.SysTools
Imports daltaRa.Common

Public Class Update_Manager
    Inherits Form
    Implements Interfaces_VB.iFormDisplay_New

#Region " Variables "

#Region " Private "

#Region " Software Page Variables "

    Private UpgradeList As List(Of but_ListButton)
    Private Updating As Boolean = False
    Private IP As Integer = 0 'indent between left of element and text.
    ''' <summary>
    ''' These are initial sizes only. LoadForm replaces them with sn(40) and sn(6) before any list
    ''' is drawn.
    ''' </summary>
    Private butheight As Integer = SysTools.sn(50)
    Private spacer As Integer = SysTools.sn(2)
    Private MyOwner As Form

    Private ConnectedToInternet As Boolean = False
    Public ContinueUpdate As Boolean

    Private Display_list As List(Of String) = New List(Of String) From {
         "New Tools found",
         "New Racks found",
         "Newr Accessories found",
         "New Tasks found",
         "New Worklflows found",
         "Firmware update found"
    }

    Private updateForm As PresentationLayer.Views.UpdatesForm

#End Region ' Software Page Variables

#Region " Header Page Variables "

    Private pnlHeader As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Public but_back_new As New but_IndentedRound
    Public but_help_new As New but_SimpleButton
    Public but_user_new As New but_SimpleButton
    Public but_bat_new As New but_SimpleButton
    Public but_settings_new As New but_SimpleButton

#End Region ' Header Page Variables

#Region " USB Page Variables "

    Private Connected As Boolean = False
    Private DriveLetter As String = String.Empty


#End Region ' USB Page Variables

#Region " Scroll/list variables "

    Private pnlConnectOption As pnl_SimplePanel
    ''' <summary>
    ''' Index 0 is the "Yes" button and index 1 the "No" button. DrawUpgradeEditor fills both.
    ''' </summary>
    Private but_Func() As ButtonProperties = New ButtonProperties(1) {}
    Private butConnect() As but_SimpleButton = New but_SimpleButton(1) {}

    ''' <summary>
    ''' Each name is passed to Updates.ListExistingResources, so adding an entry adds that resource
    ''' category to the update data.
    ''' </summary>
    Private Shared Dir_list As List(Of String) = New List(Of String) From {
         "racks",
         "accessories",
         "tools",
         "subtools",
         "tasks",
         "software",
         "firmware",
         "help",
         "instructions",
         "workflows"
    }


    Private fwidth As Integer = SysTools.sn(450)
    Private fheight As Integer = SysTools.sn(650)
    Private fTop As Integer = Skin_1.Skin.Background.FramePos_top + SysTools.sn(50)
    ''' <summary>
    ''' Centres the frame horizontally. For example, left 0, frame width 1000 and fwidth 450 give 0
    ''' + 500 - 225 = 275. The "/" gives a Double that is rounded back to Integer.
    ''' </summary>
    Private fLeft As Integer = Skin_1.Skin.Background.FramePos_left + Skin_1.Skin.Background.FrameSize_Width / 2 - fwidth / 2
    Private startpos As Integer = SysTools.sn(120)

    Private UpgradeList_Holder As pnl_SimplePanel
    Private pnlUpgrades As pnl_SimplePanel
    Private pnlListScroll As pnl_SimplePanel
    Private pnlFuncButs As pnl_SimplePanel

    Private ListUpArrow As but_IndentedRound
    Private ListDwnArrow As but_IndentedRound
    ''' <summary>
    ''' DrawConnectOptions lowers this to 5 before sizing the list panel.
    ''' </summary>
    Private NumberOfVisibleButs As Integer = 7
    ''' <summary>
    ''' Holds the index of the last button, not the count. With three buttons it is 2.
    ''' </summary>
    Private m_numberofButtons As Integer = 0
    Private ListTopbut As Integer = 0
#End Region

#End Region ' Private

#End Region ' Variables 

#Region " Enumerations and structures "

    Enum Disp_type
        Create = 0
        Edit = 1
        Authority = 2
    End Enum 'Disp_type

    Private Enum EnumFuncButtons
        NewUser
        SaveChanges
        ResetPW
        Close
        UpdateePrep
    End Enum

    Private Enum EnumMenuButtons
        Back = 1
        ReturnToOldVersion
        User = 8

    End Enum


#End Region ' Enumerations and structures

#Region " Constructor etc "


    Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub 'NEW

    Private Sub UpdateManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SysTools.SetPos(Me)
        Me.Show()
        Me.BringToFront()
        Transition.fade_in(Me, 5)
        ' Mono's ShowDialog disables every open form, the updates form inside this page too.
        If updateForm IsNot Nothing Then updateForm.Enabled = True
    End Sub

    Private Sub Type_of_update_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        AppGlobals.ActiveForm = Me
    End Sub 'Type_of_backup_Activated
    ''' <summary>
    ''' Setting the Integer ListTopbut to Nothing stores 0.
    ''' </summary>
    Private Sub Type_of_update_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        but_Func = Nothing
        MyOwner = Nothing
        pnlListScroll = Nothing
        ListUpArrow = Nothing
        ListDwnArrow = Nothing
        ListTopbut = Nothing
        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
    End Sub
    Private Sub dates()
        Me.Update()

    End Sub 'dates

    ''' <summary>
    ''' The handler is removed before Close and Dispose. Otherwise the router keeps a reference to
    ''' this form and goes on calling OnGraphicCommand after it is disposed.
    ''' </summary>
    Public Sub Back_Click(sender As but_IndentedRound, e As System.EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click

        PresentationLayer.Models.AuditTrailsModel.ReportAction("Navigate", "", EnumAuditEventLabel.Exits.ToString())

        Msg.dialogMessage = ""

        RemoveHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        Me.Close()
        Me.Dispose()


    End Sub 'Back_Click




    Public Sub LoadForm(ByVal sender As System.Windows.Forms.Form)

        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        Me.Visible = False
        ' sender becomes MyOwner. The form stays hidden with Opacity 0 here; the Load handler
        ' shows it and fades it in.
        MyOwner = sender

        Visible = False


        Header_New.SetSize_New(Me, False, True, True, True)

        Me.Opacity = 0
        DrawHeader_New()
        Dim ButtonHeight As Integer = sn(CInt(0.9 * Declarations.DotsPer_CM_Y))
        Me.SetHeaderText("System Update Manager")
        butheight = sn(40)
        spacer = sn(6)
        ' Paired with the RemoveHandler in Back_Click.
        AddHandler wfGraphicRouter.Commands, AddressOf OnGraphicCommand
        updateForm = New PresentationLayer.Views.UpdatesForm(Me)
        ' Without UpdateSoftware permission the form still opens, but file selection and update
        ' are disabled.
        If Not Data.Authority.IsAuthorised(EnumPermission.UpdateSoftware) Then
            updateForm.selectFileButton.Enabled = False
            updateForm.updateButton.Enabled = False
        End If
        updateForm.Show()
    End Sub


    Private Sub OnGraphicCommand(sender As Object, args As wfGraphicEventArgs)

        ' Set before dispatch so the interpreter acts on this form.
        Graphics_Interpreter.Active_Form = Me

        If SystemSettings.showOnGraphics Then Console.WriteLine("OnGraphics = " + Graphics_Interpreter.Active_Form.Name)
        Try
            ' Commands may arrive on another thread. Invoke runs the interpreter on the UI thread
            ' and blocks until it returns. Exceptions are only logged.
            If Me.InvokeRequired Then
                Dim del As New Declarations.wfGraphicEventDelegate(AddressOf Graphics_Interpreter.Graphic_Handler)
                Me.Invoke(del, args)
            Else
                Graphics_Interpreter.Graphic_Handler(args)
            End If
        Catch exc As Exception
            PresentationLayer.Debug.DebugHelper.WriteDebug(exc.ToString())
        End Try
    End Sub

#End Region

#Region " Functions "

    Private Sub DrawHeader_New()

        Header_New.DrawPageHeader_New_3(Me, pnlHeader, but_back_new, but_help_new, but_user_new, but_bat_new, _
                                        but_settings_new, Nothing)


    End Sub 'DrawHeader

    Private Sub SetHeaderText(Header As String)
        Header_New.HeaderText(pnlHeader, Header)

    End Sub 'SetHeaderText
    Private Sub DrawPermissionsEditor()

    End Sub

#End Region '           Functions

#Region " Display functions "

    ''' <summary>
    ''' Every path returns False, including Cancel and failure, so the result does not tell them
    ''' apart.
    ''' </summary>
    Private Function CheckForUpdates() As Boolean

        ' When offline, this asks for a USB drive until one passes Updates.USB_check, writes the
        ' update data to it, copies the updater and ejects the drive. When online, the data is
        ' written under the root of the application's drive.
        If Not Updates.CheckForInternetConnection() Then
            'no internet - try file on USB drive
            Try
                Dim message As String
                Dim USB As Boolean = False
                ' This local shadows the field of the same name. The field is set once a drive is
                ' accepted.
                Dim DriveLetter As String
                While USB = False
                    message = "This Tablet is not connected to the internet." & vbNewLine & vbNewLine & _
                            "Available updates can be checked and downloaded using any internet connected computer" & vbNewLine & _
                            "Insert a USB drive with ??Mb free space into a USB port on this tablet and press'OK'" & vbNewLine

                    Dim msg2 As String
                    msg2 = "The daltaRa_Update application and data will be copied to the USB drive"

                    FrmDialog.DisplayMessage(message, "Cancel|OK", Me, msg2, , , True)
                    FrmDialog.ShowDialog(Me)
                    ' Cancel closes and disposes this form before returning.
                    If Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then
                        Me.Close()
                        Me.Dispose()
                        Return False
                    End If
                    'check USB present with enough free space
                    DriveLetter = Updates.USB_check() 'checks USB has enough free space and sets DriveLetter
                    ' "!" from USB_check means no suitable drive, and the loop asks again.
                    If DriveLetter <> "!" Then
                        Me.DriveLetter = DriveLetter
                        USB = True
                    End If
                End While
                ' Update data is written before the updater is copied. If SetSystemInfo is
                ' cancelled, the copy still runs.
                SetSystemInfo(Me.DriveLetter)
                SysTools.WaitDisplay(Me, True, "Copying application and data to USB Drive", , , , , , -1)

                Upgrade.UpgradeSoftware.DirectoryCopy(String.Format("{0}daltaRa\daltaRa.Updates_GUI", daltaRaSpecialFolders.BaseDirectory), _
                                              String.Format("{0}daltaRa\daltaRa.Updates_GUI", DriveLetter), True)
                SysTools.WaitDisplay(Me, , , , , , , , -1)

                'remove USB to allow Windows to take control
                RemoveDriveByLetter.RemoveDriveTools.RemoveDrive(TelroLix.Extensions.StringExtensions.Left(DriveLetter.Trim, 1) + ":")


                message = "Remove the USB and insert it into a USB port on any internet connected computer" & _
                          vbNewLine & _
                          vbNewLine & _
                          "Run the 'daltaRa_Update' application."

                FrmDialog.DisplayMessage(message, "OK", Me)
                FrmDialog.ShowDialog(Me)

            Catch ex As Exception
                ' Any exception in the offline path ends here: "Failed" is shown, the wait display
                ' is closed and False is returned.
                SysTools.WaitDisplay(Me, False)
                PresentationLayer.Debug.DebugHelper.WriteDebug(ex.ToString())
                FrmDialog.DisplayMessage("Failed", "OK", Me)
                FrmDialog.ShowDialog(Me)
                Exit Function

            End Try
        Else
            'internet - run update-manager
            DriveLetter = System.IO.Path.GetPathRoot(My.Application.Info.DirectoryPath)
            ' Here DriveLetter is the root of the application directory, e.g. "C:\".
            SetSystemInfo(DriveLetter)

        End If
        Return False
    End Function
    ''' <summary>
    ''' Retries the instrument connection until it succeeds or the user cancels. On Cancel, SysInfo
    ''' stays Nothing and no update folder is written.
    ''' </summary>
    Private Sub SetSystemInfo(ByVal DriveLetter As String)
        Dim m As String
        SysTools.WaitDisplay(Me, True, "Creating Update data....")
        Updates.SysInfo = New Updates.SystemInfo

        Do
            If RunCommands.Connect(True) > 0 Then
                m = Sampler.daltaRaSampler.Instance.GetVersionNumber(1)
                ' firmwareMain and firmwareSub are fields 0 and 1 of the comma-separated version
                ' reply.
                Updates.SysInfo.firmwareMain = GetSplit(0, m, ",")
                Updates.SysInfo.firmwareSub = GetSplit(1, m, ",")
                Updates.SysInfo.sno = Sampler.daltaRaSampler.Instance.GetInstrumentSerialNumber()
                Updates.SysInfo.pword = Sampler.daltaRaSampler.Instance.SysPassword()
                Updates.SysInfo.software = String.Format("{0}.{1}.{2}.{3}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision)

                Exit Do
            Else
                Updates.SysInfo = Nothing
                SysTools.WaitDisplay(Me, False)
                FrmDialog.DisplayMessage("Ensure daltaRa is switched on and can communicate with the tablet" & vbNewLine & _
                                         "Press 'Ok to try again", "Cancel|OK", Me)
                FrmDialog.ShowDialog(Me)
                If Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then Return
            End If

        Loop

        ' The destination folder is created if missing before any resource list is written to it.
        Dim destFolder As String = daltaRaSpecialFolders.UpdatesFolder_Installed(DriveLetter)
        daltaRaSpecialFolders.CheckFolderExists(destFolder, True)

        'Get list of Resources which are on this system
        For Each dir As String In Dir_list


            SysTools.WaitDisplay(Me, True, "Creating Update data...." & dir)
            Updates.ListExistingResources(destFolder, dir)

        Next 'dir

        SysTools.WaitDisplay(Me, False)


    End Sub
    ''' <summary>
    ''' Appends ".exe" when missing. The check is case-sensitive, so "SETUP.EXE" becomes
    ''' "SETUP.EXE.exe". Returns True as soon as the file exists under daltaRa\Updates\ on any
    ''' removable drive.
    ''' </summary>
    Private Function DoUSBDownload(ByVal fileName As String) As Boolean

        Dim removableDrives As Integer = 0

        If Not fileName.EndsWith(".exe") Then fileName += ".exe"

        For Each drive As System.IO.DriveInfo In My.Computer.FileSystem.Drives
            If drive.DriveType = IO.DriveType.Removable Then
                ' it's removable she's a-happy!
                removableDrives += 1
                Dim destDirectory As String = IO.Path.Combine(drive.Name, "daltaRa\Updates\")

                Dim fullFilePath As String = IO.Path.Combine(destDirectory, fileName)

                If IO.File.Exists(fullFilePath) Then
                    Return True
                End If

            End If
        Next

        Return False


    End Function

#End Region

#Region " Drawing "

    Public Sub DrawUpgradeEditor()

        Updating = True 'flag used to filter selection screen events if sel autoed


        pnlConnectOption = New pnl_SimplePanel
        With pnlConnectOption
            .Parent = Me
            .Height = butheight
            .Top = fTop
            .Left = fLeft
            .Width = fwidth
            .Style = pnl_SimplePanel.eStyle.Vars
            Skin_1.Set_SimplePanel_New(pnlConnectOption)
            ' This value is replaced below once the text width is known.
            .AuxSpacePercent = 20
            .TextAlign = Drawing.ContentAlignment.MiddleRight
            .Text = "Is this tablet connected to the internet?"
            .Enabled = True
            .Visible = True
            ' Percentage of the width left after the text and a sn(20) margin. For example, width
            ' 450 and text width 300 give 100 × (450 − 320) / 450 ≈ 28.9.
            .AuxSpacePercent = (100 * (.Width - (SysTools.GetTextWidth(.Text, pnlConnectOption, .Font) + SysTools.sn(20))) / .Width)
        End With
        but_Func(0) = New ButtonProperties(50, True, "Yes" _
                                     , ButtonProperties.eHLStyle.Normal _
                                        , EnumPermission.ViewReports)
        but_Func(1) = New ButtonProperties(50, True, "No" _
                              , ButtonProperties.eHLStyle.Normal _
                                 , EnumPermission.ViewReports)

        ' The buttons sit at the right, with left at width − sn(124) and width sn(120), leaving a
        ' sn(4) margin.
        FunctionButtons.CreateMenuStrip_new(pnlConnectOption, but_Func, butConnect, Declarations.MeasureType.Percentage, _
                                                    0, 1, _
                                                     pnlConnectOption.Width - SysTools.sn(120 + 4), _
                                                     SysTools.sn(4), _
                                                     SysTools.sn(120), _
                                                     pnlConnectOption.Height - SysTools.sn(4), False)


        For i As Integer = 0 To 1
            AddHandler butConnect(i).ButCLick, AddressOf ButConnected_Click
            ' Tag holds the connection flag at draw time and is not refreshed on later clicks.
            butConnect(i).Tag = ConnectedToInternet
            butConnect(i).HLStyle = but_SimpleButton.eHLStyle.List
            pnlConnectOption.Controls.Add(butConnect(i))
        Next

        ' "No" starts highlighted unless a connection was already confirmed.
        If ConnectedToInternet Then
            butConnect(0).HLState = True
            butConnect(1).HLState = False
        Else
            butConnect(0).HLState = False
            butConnect(1).HLState = True

        End If
    End Sub 'DrawTypes
    ''' <summary>
    ''' "Yes" is accepted only if an internet connection is actually detected. Otherwise the choice
    ''' falls back to the "No" button.
    ''' </summary>
    Public Sub ButConnected_Click(sender As but_SimpleButton, e As EventArgs)

        Dim Line As Control = sender.Parent

        ' va holds "1" or "0". With implicit conversion, va = 1 compares numerically, and
        ' assigning va to the Boolean gives True for "1" and False for "0".
        Dim va As String = "0"

        If sender.Text = "Yes" Then va = "1"

        If va = 1 Then
            If Not Updates.CheckForInternetConnection() Then
                FrmDialog.DisplayMessage(String.Format("No Internet connection is detected.", Environment.NewLine), "OK", Me, _
                                         "Make sure this tablet is connect to internet to use this option")
                FrmDialog.ShowDialog(Me)
                va = "0"
                sender = butConnect(1)
            End If
        End If


        ' Highlights are cleared by matching Text, so button texts must differ. Every control on
        ' the parent must be a but_SimpleButton, or the cast in this loop throws.
        For Each but As but_SimpleButton In Line.Controls
            If but.Text <> sender.Text Then but.HLState = False

        Next 'but
        sender.HLState = True
        ConnectedToInternet = va

        If va = 1 Then
            DrawConnectOptions()
        Else
            DrawUnConnectOptions()
        End If


    End Sub
    Private Sub DrawConnectOptions()


        ' Panels and list are built on the first call only. Later calls just show them again.
        If UpgradeList_Holder Is Nothing Then
            UpgradeList_Holder = New pnl_SimplePanel
            With UpgradeList_Holder
                .Parent = Me
                Skin_1.Set_Dialog_New(UpgradeList_Holder)
                .Width = fwidth
                .Top = pnlConnectOption.Top + pnlConnectOption.Height + SysTools.sn(30)
                .Left = fLeft
                .Text = "Checking for updates"
                .Visible = False
            End With

            pnlUpgrades = New pnl_SimplePanel
            With pnlUpgrades
                NumberOfVisibleButs = 5
                .Parent = UpgradeList_Holder
                Skin_1.Set_SimplePanel_New(pnlUpgrades)
                .ColorFillSolid = Color.Black
                .BorderShow = False
                .Top = SysTools.sn(40)
                .Left = SysTools.sn(1)
                .Name = "List Holder Panel"
                .Width = UpgradeList_Holder.Width - (.Left * 2)
                ' Leaves room for one more button than are visible, e.g. (5 + 1) × (40 + 6) = 276
                ' with butheight 40 and spacer 6.
                .Height = ((NumberOfVisibleButs + 1) * (butheight + spacer))

            End With
            pnlListScroll = New pnl_SimplePanel
            With pnlListScroll
                .Visible = True
                .Parent = pnlUpgrades
                Skin_1.Set_SimplePanel_New(pnlListScroll)
                .Top = 0
                .Left = 1
                .Name = "Scrolling Panel"
                .Width = pnlUpgrades.Width - .Left
            End With

            pnlFuncButs = New pnl_SimplePanel
            With pnlFuncButs
                .Parent = UpgradeList_Holder
                Skin_1.Set_SimplePanel_New(pnlFuncButs)
                .Left = pnlUpgrades.Left
                .Top = pnlUpgrades.Top + pnlUpgrades.Height + SysTools.sn(10)
                .Width = pnlUpgrades.Width
                .Height = SysTools.sn(36)
                .Enabled = True
            End With


            Display_UpgradesList()
            ' Set after the list is built so the holder ends sn(10) below the function buttons.
            UpgradeList_Holder.Height = pnlFuncButs.Top + pnlFuncButs.Height + SysTools.sn(10)
        End If
        UpgradeList_Holder.Visible = True
    End Sub
    Private Sub DrawUnConnectOptions()

        If UpgradeList_Holder IsNot Nothing Then
            UpgradeList_Holder.Visible = False
        End If

    End Sub

    Private Sub ClearButtonList()
        If Not IsNothing(UpgradeList) Then
            UpgradeList.Clear()

        End If
    End Sub


    Private Sub Display_UpgradesList()

        ' Buttons are addressed by loop index, so the list must be empty on entry. This runs only
        ' once, from DrawConnectOptions.
        If IsNothing(UpgradeList) Then UpgradeList = New List(Of but_ListButton)

        Dim up_list() As String = {"Check for Software Updates", "Check for Firmware Updates", "Check for all updates"}

        For i As Integer = 0 To (up_list.Count - 1)
            UpgradeList.Add(New but_ListButton())
            With UpgradeList(i)


                m_numberofButtons = i
                .Parent = Me.pnlListScroll
                .Height = butheight

                Skin_1.Set_ListButton_New(UpgradeList(i), but_ListButton.eStyle.Task)

                .Enabled = True
                .Visible = True
                .BringToFront()
                .Tag = i
                .Left = sn(12)
                .TextAlign = ContentAlignment.MiddleCenter
                .AuxSpacePercent = 0
                .Text = up_list(i)
                .AuthTask = EnumPermission.UpdateSoftware
                AddHandler .GestureMove, AddressOf ScrollGesture
                AddHandler .GestureStop, AddressOf Scrollreleased
                AddHandler .ButDoubleCLick, AddressOf ButList_DoubleClick
                .Width = pnlListScroll.Width - (.Left * 2)
                If i = 0 Then
                    .Top = spacer

                Else
                    ' Each button starts spacer below the bottom of the previous one.
                    .Top = UpgradeList(i - 1).Top + UpgradeList(i - 1).Height + spacer

                End If
                ' Bottom of the last button plus spacer plus 200 extra, e.g. top 98, height 40 and
                ' spacer 6 give 344.
                pnlListScroll.Height = .Top + .Height + spacer + 200

            End With

        Next 'i


        ' Set True in DrawUpgradeEditor and cleared once the list exists.
        Updating = False


    End Sub
    Public Sub ButList_DoubleClick(sender As Object, e As EventArgs)

    End Sub


    Private Sub ScrollGesture(sender As but_ListButton, XVal As Single, YVal As Single)
        'scrolls files list on mouse move
        SysTools.DoScrollGesture(sender, Me.m_numberofButtons, Me.NumberOfVisibleButs, pnlListScroll, pnlUpgrades, ListUpArrow, ListDwnArrow, YVal)

    End Sub 'ScrollGesture

    Private Sub Scrollreleased(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        ListTopbut = SysTools.DoScrollReleasedFile(UpgradeList, pnlListScroll, m_numberofButtons, spacer)

    End Sub


    Private Sub DWNListArrow_Click(sender As but_IndentedRound, e As EventArgs)
        If ListTopbut + 1 < m_numberofButtons Then
            ListTopbut += 1
            ' Moves the scroll panel up so the button at ListTopbut sits sn(6) below the top of
            ' the visible area.
            pnlListScroll.Top = -1 * UpgradeList(ListTopbut).Top + sn(6)
            pnlListScroll.Update()



        End If
        SetListArrows(ListTopbut, Me.NumberOfVisibleButs, Me.m_numberofButtons)

    End Sub

    Private Sub UpListArrow_Click(sender As but_IndentedRound, e As EventArgs)

        If ListTopbut - 1 >= 0 Then
            ListTopbut -= 1
            pnlListScroll.Top = -1 * UpgradeList(ListTopbut).Top + sn(6)
            pnlListScroll.Update()

        End If
        SetListArrows(ListTopbut, Me.NumberOfVisibleButs, Me.m_numberofButtons)

    End Sub

    ''' <summary>
    ''' Up is enabled past the first button. Down stays enabled while topbut + NoOfVisibleButs − 1
    ''' &lt; Totalbuts; for example, 0 + 5 − 1 = 4 &lt; 2 is false, so Down is off with three
    ''' buttons.
    ''' </summary>
    Private Sub SetListArrows(ByVal topbut As Integer, ByVal NoOfVisibleButs As Integer, ByVal Totalbuts As Integer)
        If topbut > 0 Then
            ListUpArrow.Enabled = True
        Else
            ListUpArrow.Enabled = False
        End If

        If (topbut + NoOfVisibleButs - 1) < Totalbuts Then
            ListDwnArrow.Enabled = True
        Else
            ListDwnArrow.Enabled = False
        End If

    End Sub
    ' === Reads the last line in within a text file ===
    Public Shared Function ReadLastLine(ByVal FileName As String) As Integer

        ' Each line is converted to Integer, so a non-numeric or empty line throws. An empty file
        ' returns 0.
        Dim strLine As Integer


        ' === Open the file and READ ALL text ===
        Using MyReader As IO.StreamReader = IO.File.OpenText(FileName)

            Do While MyReader.Peek > -1

                strLine = MyReader.ReadLine()

            Loop

        End Using


        Return strLine

    End Function

    Public Shared Sub Upgrade_Prep()

        Const title As String = "Do you want to upgrade software Now?"

        Const msg As String = "or later ?"
        Const msgboxicon As MessageBoxButtons = MessageBoxButtons.YesNo

        Dim result As DialogResult
        result = Messages.ShowMsg(String.Format("Do you want to upgrade software now ?"), "Yes|No")

        If result = DialogResult.Yes Then


        ElseIf result = DialogResult.No Then

        End If

    End Sub
    Public Shared Sub DoFirmWareUpgrade()

        Dim Picboot As New Upgrade.picboot_n

        ' The wait message asks for a power cycle, and polling starts after a 3 s pause.
        SysTools.WaitDisplay(Nothing, True, "To begin Firmware Upgrade switch power to the daltaRa off and On")

        System.Threading.Thread.Sleep(3000)
        ' Stays False for the whole polling loop and is set back to True before ReConnect.
        Sampler.daltaRaSampler.Instance.AllowReconnect = False

        Dim Firmware As String
        Dim timer As New Stopwatch
        timer.Start()
        ' Polls the firmware version until the reply is empty, which disconnects and ends the
        ' loop, or until 30 000 ms pass. Both paths go on to reconnect.
        Do
            Firmware = String.Empty
            Firmware = Sampler.daltaRaSampler.Instance.GetVersionNumber(1)

            If Firmware = String.Empty Then

                Sampler.daltaRaSampler.Instance.DisConnect(False)


                Exit Do

            Else
                Console.WriteLine(String.Format("{0} - {1}", Now(), Firmware))
            End If


        Loop Until timer.ElapsedMilliseconds >= 30000
        timer = Nothing
        Sampler.daltaRaSampler.Instance.AllowReconnect = True
        Sampler.daltaRaSampler.Instance.DisConnect(False)
        SysTools.WaitDisplay(Nothing)


        Sampler.daltaRaSampler.Instance.ReConnect()
        ' Written after ReConnect and before the power-cycle prompt.
        Sampler.daltaRaSampler.Instance.WriteEEPROM(403, 1)
        Messages.DispMsg("Please,  turn off daltaRa for 3 sec and then turn  back on")

    End Sub

    Public Sub PageMenu_Click_New(sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New


    End Sub

#End Region

End Class
