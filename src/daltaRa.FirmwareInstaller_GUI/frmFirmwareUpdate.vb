Imports System.IO

''' <summary>
''' Full-screen form whose Load handler runs the whole update on the UI thread and then ends the
''' application. During the update the screen changes only through explicit Refresh calls.
''' </summary>
Public Class frmFirmwareUpdate

#Region "Page Specifics"
    'Page Specifics
    Public Shared DownloadDetails_Holder As pnl_SimplePanel

    ''' <summary>
    ''' These shared panels are created by DrawUpdatesPanels, so the PrepareDisplayFor methods
    ''' require LoadForm to have run first.
    ''' </summary>
    Public Shared pnlDownloadDetails As pnl_SimplePanel

    Public Shared progressBar_Holder As pnl_SimplePanel
    Public Shared progressBar As pnl_SimplePanel

    Private selectedPicInfos As daltaRa.Sampler.picInfos = New daltaRa.Sampler.picInfos()
    Private deleteFiles As Boolean = False

    ''' <summary>
    ''' Full paths of the main (M) and secondary (P) processor hex files, filled in by
    ''' DoFirmwareUpdate before flashing.
    ''' </summary>
    Public Shared File_M As String = String.Empty
    Public Shared File_P As String = String.Empty

#End Region

    'Index Page Standard - Do not modify

#Region "Default Properties"
#Region "Page Variables"

#Region "Standard"

    Private HeaderPanel_new As pnl_SimplePanel = New pnl_SimplePanel
    Private Logo_new As pnl_SimplePanel = New pnl_SimplePanel
    Private but_back_new As but_IndentedRound = New but_IndentedRound

#End Region

#End Region

#Region "Page Specifics"

    Public Sub LoadForm(delFiles As Boolean)

        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        Me.SetStyle(ControlStyles.UserPaint, True)
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        Me.WindowState = FormWindowState.Maximized


        Me.Refresh()

        Me.BackColor = Color.FromArgb(255, 254, 255)
        ' The near-white back colour becomes the transparency key, so the form background is
        ' see-through while pure white (255,255,255) content still draws.
        Me.TransparencyKey = Me.BackColor

        deleteFiles = delFiles

        vbSettings.PageMenu_Pos = "Top"
        vbSettings.AspectRatio = "3:2"

        DrawHeader_New("Firmware Installer v1.0")

        DrawUpdatesPanels()
        DownloadDetails_Holder.Visible = False

    End Sub

    Private Sub DrawHeader_New(ByVal header As String)
        Header_New.DrawPageHeader_New(Me, Logo_new, HeaderPanel_new, but_back_new)
        Header_New.HeaderText(HeaderPanel_new, header)
    End Sub

#End Region

#End Region


    Private Sub DoFirmwareUpdate()

        Dim MPic_file As String = String.Empty
        Dim PPic_file As String = String.Empty

        ' A name containing "-3001-" is the main processor image and one containing "-3002-" is
        ' the secondary. When several names match, the last one enumerated wins. If the folder
        ' does not exist, nothing is done.
        Dim ds As DirectoryInfo = New DirectoryInfo(LoadPath)

        If ds.Exists Then
            Dim ifs() As FileInfo = ds.GetFiles()
            For Each f As FileInfo In ifs
                If (f.Name.Contains("-3001-")) Then
                    MPic_file = f.Name
                ElseIf (f.Name.Contains("-3002-")) Then
                    PPic_file = f.Name
                End If
            Next

            ' Both images are required. End stops the application at once, so nothing after the
            ' dialog runs.
            If MPic_file = "" Or PPic_file = "" Then
                FrmDialog.DisplayMessage("Could not find files", "OK", Nothing, "")
                FrmDialog.ShowDialog(Me)
                Me.Close()
                End
            End If

            Try
                File_M = Path.Combine(LoadPath, MPic_file)
                File_P = Path.Combine(LoadPath, PPic_file)
            Catch
                FrmDialog.DisplayMessage("Could not find files", "OK", Nothing, "")
                FrmDialog.ShowDialog(Me)
                Me.Close()
                End
            End Try

            closeSerial()

            If CheckStatus() Then
                If Not Update_firmware() Then
                    FrmDialog.DisplayMessage("The firmware update did not complete", "OK", Nothing, "")
                    FrmDialog.ShowDialog(Me)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Gets the instrument into bootloader mode. Returns False on Cancel or Skip, when no
    ''' connection can be made, when the bootloader ping is neither found nor faulted, when the
    ''' EEPROM write fails, or when the power-off wait or the bootloader wait times out. Otherwise returns True.
    ''' </summary>
    Public Function CheckStatus() As Boolean

        If Default_CommsType <> daltaRaCommon.EnumCommsType.USB Then

            Try

                ' MANUALLY SWITCH TO USB HERE
                FrmDialog.DisplayMessage("Firmware updates require USB communications with the DALTARA Workstation" & vbCrLf & "Ensure a USB cable is correctly fitted and select 'OK' to continue", "Cancel|Skip|OK", Me, "Select 'Skip' to postpone firmware update until next restart" & vbCrLf & "Select 'Cancel' to cancel the firmware update")
                FrmDialog.ShowDialog(Me)

                ' OK falls through to the connection attempt, and any exception from the dialog
                ' only beeps and continues.
                If SysTools.Msg.dialogReply = Windows.Forms.DialogResult.Cancel Then
                    Return False
                ElseIf SysTools.Msg.dialogMessage = "Skip" Then
                    Return False
                End If

            Catch ex As Exception
                Beep()

            End Try

        End If

        Dim bootFound As Boolean = False

        ' The result is a COM port number when the application firmware answers, -1 when it does
        ' not (tried twice), and -2 when no connection can be made. The bootloader then uses the
        ' port that answered.
        Dim retValue As Integer = Comms.ConnectToDaltara()

        If retValue = -1 Then
            retValue = Comms.ConnectToDaltara()
        End If

        If retValue > -1 Then
            daltaRa.Sampler.picboot_config.COMPortName = Comms.serialPort.PortName
            UnLockSystem(False)
            SetSoftReset()
        Else
            CanDoSoftReset = False
            OldBootloaderMode = True
        End If

        If retValue = -2 Then 'Cant connect
            Return False
        End If

        Dim bootHold As BootloaderFound = BootloaderFound.None
        Dim sw As New Stopwatch

        ' With no application answer the instrument may already be in its bootloader, so the
        ' bootloader is pinged directly before asking for a power cycle.
        If retValue = -1 Then
            bootHold = Comms.Bootloader_Ping()
            If bootHold = BootloaderFound.isTrue Then
                bootFound = True

                'New Check for Old Bootloader
                Dim strVerHold As String = Comms.Bootloader_VersionNumber()
                If strVerHold <> "" Then
                    ' A version below 1.6, e.g. "1.5", selects the old bootloader handling. An
                    ' empty reply leaves the mode as set above.
                    OldBootloaderMode = Not VersionAtLeast(strVerHold, 1, 6)
                End If

            ElseIf bootHold = BootloaderFound.isFault Then
                bootFound = False
            Else
                FrmDialog.DisplayMessage("A fatal error has occured during the Firmware Update" & vbCrLf & "Please call your local DALTARA representative for service support", "OK", Nothing, "")
                FrmDialog.ShowDialog()
                Return False
            End If

        End If

        If Not bootFound Then

            If retValue <> -1 Then
                ' EEPROM address 403 is cleared before entering the bootloader and is set to 1
                ' only after both processors are flashed.
                If Not Comms.WriteEEPROM(403, 0) Then
                    FrmDialog.DisplayMessage("An error occured writing an EEPROM value", "OK", Nothing, "")
                    FrmDialog.ShowDialog()
                    Return False
                End If

                ' Without soft reset support the operator must switch the power off and on. The
                ' wait for power-off is capped at 60 * 60000 ms, one hour, and a timeout returns
                ' False.
                If CanDoSoftReset = False Then
                    WaitDisplay_2(Nothing, True, "Update Firmware" & vbCrLf & vbCrLf & "Switch power to daltaRa to OFF", "", Nothing, Nothing, True)
                    sw.Start()

                    Dim pingOld As Boolean = True
                    Dim dblDone As Boolean = False

                    Do
                        Dim isTrue As Boolean = Comms.Ping_daltaRa_OFF(1)
                        If isTrue Then
                            pingOld = False
                            dblDone = True
                        End If

                    Loop Until (dblDone = True) Or sw.ElapsedMilliseconds >= (60 * 60000)

                    If pingOld Then
                        Return False
                    End If 'Cant find Daltara
                    WaitDisplay_2(Nothing, True, "Update Firmware" & vbCrLf & vbCrLf & "Switch power to daltaRa to ON", "", Nothing, Nothing, True)
                Else
                    SoftReset()
                End If

                ' The stopwatch is not reset, so if it was started above, this one-hour limit
                ' counts from the power-off prompt.
                sw.Start()
                Do
                    System.Threading.Thread.Sleep(100)
                    bootHold = Comms.Bootloader_Ping()
                Loop Until bootHold = BootloaderFound.isTrue Or sw.ElapsedMilliseconds >= (60 * 60000)
                If bootHold <> BootloaderFound.isTrue Then
                    WaitDisplay_2(Nothing, False)
                    Return False
                End If

                Dim strVer As String = Comms.Bootloader_VersionNumber()

                'New Check for Old Bootloader
                If strVer <> "" Then
                    OldBootloaderMode = Not VersionAtLeast(strVer, 1, 6)
                End If

            Else
                ' This branch is reached when the bootloader ping reported a fault. The operator
                ' power-cycles the instrument and the bootloader is polled every 100 ms for up to
                ' one hour.
                WaitDisplay_2(Nothing, True, "Update Firmware" & vbCrLf & vbCrLf & "Switch power to daltaRa OFF and ON", "", Nothing, Nothing, True)

                sw.Start()
                Do
                    System.Threading.Thread.Sleep(100)
                    bootHold = Comms.Bootloader_Ping()
                Loop Until bootHold = BootloaderFound.isTrue Or sw.ElapsedMilliseconds >= (60 * 60000)
                If bootHold <> BootloaderFound.isTrue Then
                    WaitDisplay_2(Nothing, False)
                    Return False
                End If

                Dim strVer As String = Comms.Bootloader_VersionNumber()

                'New Check for Old Bootloader
                If strVer <> "" Then
                    OldBootloaderMode = Not VersionAtLeast(strVer, 1, 6)
                End If

            End If


        End If

        Return True

    End Function

    Private Sub SetSoftReset()
        ' Field 3 of each reply holds the version of processor "1" or "2" with dashes, e.g. "1-18"
        ' becomes 1.18. Soft reset needs at least 1.17 on the first processor and 1.19 on the
        ' second.
        Dim strVarPIC1 As String = Comms.sendcommand(daltaRa.Sampler.CMDID.GET_FIRMWARE_VERSION, "1").Values(3)
        Dim strVarPIC2 As String = Comms.sendcommand(daltaRa.Sampler.CMDID.GET_FIRMWARE_VERSION, "2").Values(3)

        strVarPIC1 = Replace(strVarPIC1, "-", ".")
        strVarPIC2 = Replace(strVarPIC2, "-", ".")

        If VersionAtLeast(strVarPIC1, 1, 17) And VersionAtLeast(strVarPIC2, 1, 19) Then
            CanDoSoftReset = True
        Else
            CanDoSoftReset = False
        End If
    End Sub

    Private Function VersionAtLeast(ByVal ver As String, ByVal major As Integer, ByVal minor As Integer) As Boolean
        Dim parts() As String = ver.Split("."c)
        Dim verMajor As Integer = CInt(parts(0))
        Dim verMinor As Integer = If(parts.Length > 1, CInt(parts(1)), 0)
        Return verMajor > major OrElse (verMajor = major AndAlso verMinor >= minor)
    End Function

    ''' <summary>
    ''' Flashes the main processor, then the secondary, then sets EEPROM 403 to 1 and resets. Any
    ''' exception or failed step returns False, and the later steps are not run.
    ''' </summary>
    Public Function Update_firmware() As Boolean
        Dim sw As New Stopwatch

        ' The target has 524288 bytes (512 × 1024) of flash and a 16384-byte bootloader, written
        ' in 128-byte blocks, i.e. 4096 blocks over the whole flash.
        selectedPicInfos.idCode = &HD6
        selectedPicInfos.family = "F"
        selectedPicInfos.description = "PIC32MX3xx_to_7xx w/512KB flash"
        selectedPicInfos.flashMem = 524288
        selectedPicInfos.eepromMem = 0
        selectedPicInfos.startPosEEPROM = 0
        selectedPicInfos.bootloaderSize = 16384
        selectedPicInfos.blockSize = 128
        daltaRa.Sampler.picboot_n.selectedPicInfos = selectedPicInfos

        Try

            pnlDownloadDetails.Text = "Preparing Main Processor for firmware update"

            If Not PrepareFor_Update() Then
                Return False
            End If

            PrepareDisplayFor_M_Upgrade()

            If Not daltaRa.Sampler.picboot_n.writeFile(File_M) Then
                Return False
            End If

            PrepareDisplayFor_Transition()

            ' Gives the main processor time to restart on its new firmware before it is pinged.
            System.Threading.Thread.Sleep(5000)


            If Not (Comms.Ping_daltaRa_ON(2000)) Then
                Return False
            End If


            ' The secondary processor is flashed only after the main processor answers again and
            ' has been put into download mode with status 1.
            If Not Main_to_Download_Mode(1) Then
                Return False
            End If

            If Comms.Bootloader_Ping() <> BootloaderFound.isTrue Then
                Return False
            End If

            If Not PrepareFor_Update() Then
                Return False
            End If

            PrepareDisplayFor_P_Upgrade()

            If Not daltaRa.Sampler.picboot_n.writeFile(File_P) Then
                Return False
            End If

            PrepareDisplayFor_Reboot()

            System.Threading.Thread.Sleep(12000) ' Leave some time to process

            If Not Comms.WriteEEPROM(403, 1) Then
                Return False
            End If

            System.Threading.Thread.Sleep(200)

            ' Clear_P and SoftReset come after the EEPROM write, so the flag is already 1 when the
            ' instrument restarts.
            Comms.Clear_P()
            Comms.SoftReset()

        Catch
            Return False
        End Try

        Return True

    End Function

    Public Function Main_to_Download_Mode(ByVal status As Int32) As Boolean
        Return SetDownloadMode(status)
    End Function

#Region "Screen Specifics"


    ''' <summary>
    ''' End stops the application at once.
    ''' </summary>
    Public Sub Back_Click(ByVal sender As but_IndentedRound, ByVal e As EventArgs)
        End
    End Sub

    'Gui Functions
    Public Shared Function PrepareFor_Update() As Boolean
        ' Retries Set_Pic_For_Download, each try allowed 5 * 60000 ms (five minutes), with no
        ' limit on attempts. It returns only on success, so it never returns False.
        Dim result As Boolean = False

        Do

            If (daltaRa.Sampler.picboot_n.Set_Pic_For_Download(5 * 60000, True)) Then
                result = True
            End If

            If result Then
                Exit Do
            End If

        Loop

        Return result

    End Function

    ''' <summary>
    ''' Each PrepareDisplayFor method clears the wait display, resets the progress bar to zero width
    ''' and refreshes at once, because the UI thread is busy flashing and would not repaint
    ''' otherwise.
    ''' </summary>
    Public Sub PrepareDisplayFor_M_Upgrade()
        WaitDisplay_2(Nothing, False, "", "", Nothing, Nothing, True)

        DownloadDetails_Holder.Text = String.Format("Updating Main Processor Firmware...")
        pnlDownloadDetails.AuxText = ""
        progressBar.Width = 0
        progressBar.Refresh()
        DownloadDetails_Holder.Visible = True
        DownloadDetails_Holder.Refresh()

    End Sub

    Public Sub PrepareDisplayFor_Transition()
        WaitDisplay_2(Nothing, False, "", "", Nothing, Nothing, True)

        DownloadDetails_Holder.Text = String.Format("...")
        pnlDownloadDetails.Text = "Preparing Seconday Processor for firmware update"
        pnlDownloadDetails.AuxText = ""
        progressBar.Width = 0
        progressBar.Refresh()
        DownloadDetails_Holder.Visible = True
        DownloadDetails_Holder.Refresh()

    End Sub
    Public Sub PrepareDisplayFor_P_Upgrade()
        WaitDisplay_2(Nothing, False, "", "", Nothing, Nothing, True)

        DownloadDetails_Holder.Text = String.Format("Updating Secondary Processor Firmware...")
        pnlDownloadDetails.AuxText = ""
        progressBar.Width = 0
        progressBar.Refresh()
        DownloadDetails_Holder.Visible = True
        DownloadDetails_Holder.Refresh()

    End Sub

    Public Sub PrepareDisplayFor_Reboot()
        WaitDisplay_2(Nothing, False, "", "", Nothing, Nothing, True)
        DownloadDetails_Holder.Text = String.Format("Firmware Updated successfully")
        pnlDownloadDetails.Text = "Waiting for system reboot..."
        pnlDownloadDetails.AuxText = ""
        progressBar.Width = 0
        progressBar.Refresh()
        DownloadDetails_Holder.Visible = True
        DownloadDetails_Holder.Refresh()

    End Sub

    Public Sub DrawUpdatesPanels()

        ' The panels are recreated on each call, and the shared fields then point at the new ones.
        DownloadDetails_Holder = New pnl_SimplePanel


        With DownloadDetails_Holder
            .Parent = Me
            Skin_1.Set_SimplePanel_New(DownloadDetails_Holder)
            .ColorFillSolid = Skin_1.Skin.Panels.PanelColor
            .Corners.UpperRight = sn(20)
            .Corners.LowerRight = sn(20)
            .Style = pnl_SimplePanel.eStyle.Vars
            .AuxSpacePercent = 0
            .TextAlign = ContentAlignment.TopLeft
            .TextMargin = New Padding(0, sn(5), 0, 0)
            .ForeColor = Skin_1.Skin.Orange
            .AuxTextAlign = ContentAlignment.TopRight
            .AuxTextMargin = New Padding(0, sn(5), sn(10), 0)
            .AuxForeColor = Skin_1.Skin.LightestWhite

            .Height = sn(100)
            .Width = sn(400)
            .Visible = False
        End With


        pnlDownloadDetails = New pnl_SimplePanel

        With pnlDownloadDetails
            .Parent = DownloadDetails_Holder
            Skin_1.Set_SimplePanel_New(pnlDownloadDetails)
            .Style = pnl_SimplePanel.eStyle.Task
            .AuxSpacePercent = 50
            .TextAlign = ContentAlignment.MiddleLeft
            .ForeColor = Skin_1.Skin.LightestWhite
            .Font = New Font("Arial", sn(10.0F), FontStyle.Regular)
            .AuxFont = New Font("Arial", sn(8.0F), FontStyle.Regular)
            .AuxTextAlign = ContentAlignment.BottomLeft
            .AuxForeColor = Skin_1.Skin.LightGray
            .AuxTextMargin = New Padding(0)

            .Top = sn(30)
            .Height = sn(40)
            .Left = 0
            ' The inner widths depend on the holder width, so the holder's size is set first.
            .Width = DownloadDetails_Holder.Width - .Left - sn(10)
            .Corners.UpperRight = DownloadDetails_Holder.Corners.UpperRight
            .Corners.LowerRight = DownloadDetails_Holder.Corners.LowerRight

        End With

        progressBar_Holder = New pnl_SimplePanel

        With progressBar_Holder
            .Parent = DownloadDetails_Holder
            Skin_1.Set_SimplePanel_New(progressBar_Holder)
            .BorderShow = True
            .BorderWidth = 1
            .BorderColor = Skin_1.Skin.DarkOrange
            .Height = sn(10)
            .Top = DownloadDetails_Holder.Height - .Height - sn(10)
            .Left = 0
            .Width = DownloadDetails_Holder.Width - .Left - sn(10)
            .Corners.All = 0

        End With

        progressBar = New pnl_SimplePanel

        With progressBar
            .Parent = progressBar_Holder
            Skin_1.Set_SimplePanel_New(progressBar)
            .ColorFillSolid = Skin_1.Skin.DarkOrange
            .Height = progressBar_Holder.Height
            .Top = 0
            .Left = 0
            .Width = 0
            .Corners.All = 0

        End With


        With DownloadDetails_Holder
            .Corners.UpperLeft = sn(20)
            .Corners.LowerLeft = sn(20)
            .Corners.UpperRight = sn(20)
            .Corners.LowerRight = sn(20)
            ' Centres the holder in the skin frame. A frame top of 100 and height of 600 with a
            ' holder height of 100 gives 100 + 300 - 50 = 350.
            .Top = (Skin_1.Skin.Background.FramePos_top + Skin_1.Skin.Background.FrameSize_Height / 2) - (.Height / 2)
            .Left = (Skin_1.Skin.Background.FramePos_left + Skin_1.Skin.Background.FrameSize_Width / 2) - (.Width / 2)
            .TextMargin = New Padding(sn(10), sn(5), 0, 0)
        End With

        ' Replaces the earlier Left of 0 with an sn(10) inset and recomputes the width, so both
        ' sides get the same margin.
        With progressBar_Holder
            .Left = sn(10)
            .Width = DownloadDetails_Holder.Width - .Left - sn(10)
        End With

        With pnlDownloadDetails
            .Left = sn(10)
            .Width = DownloadDetails_Holder.Width - .Left - sn(10)
        End With

    End Sub

#End Region

    Private Sub DoFirmwareUpdate_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '' THIS HAS TO BE HERE
        Me.Show()
        ' Show and Refresh paint the form before DoFirmwareUpdate blocks the UI thread.
        Me.Refresh()
        Me.TopMost = True


        ' Runs to completion synchronously. End then stops the application whether the update
        ' succeeded or not, except in Install mode, which goes on to restart the main program.
        DoFirmwareUpdate()
        Me.Close()
        If run_Mode = RunMode.Install Then Return
        Me.Dispose()
        End
    End Sub

    Public Shared Sub DeleteHexFiles()

    End Sub

End Class
