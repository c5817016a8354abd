Imports System.Net
Imports System.Net.Mail
Imports System.IO
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Reflection.Assembly
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Management
Imports System.Threading
Imports System.Globalization
Imports Newtonsoft.Json
Imports System.IO.Compression


Public Class Main
    Implements Interfaces_VB.iFormDisplay_New

    Dim logo As pnl_SimplePanel

    Dim Updating As Boolean = False
    Dim butheight As Integer = sn(61)
    Dim pnlConnectOption As pnl_SimplePanel
    Dim but_Func(1) As ButtonProperties   '0) = USB/Cloud; 1) = Download Updates
    Dim butConnect(1) As but_SimpleButton
    Dim fwidth As Integer = sn(450)
    Dim fheight As Integer = sn(650)
    Dim fTop As Integer = Skin.Background.FramePos_top + sn(50)
    Dim fLeft As Integer = Skin.Background.FramePos_left + Skin.Background.FrameSize_Width / 2 - fwidth / 2
    Dim startpos As Integer = sn(120)

    'Lists of Updates
    Dim ClassList_Holder As pnl_SimplePanel
    Dim pnlClassList As pnl_SimplePanel
    Dim pnlClassListScroll As pnl_SimplePanel
    Dim ClassListUpArrow As but_IndentedRound
    Dim ClassListDwnArrow As but_IndentedRound
    Dim NoOfVisibleClassListButs As Integer = 6
    Dim NoOfClassListButs As Integer = 0
    Dim ClassListTopbut As Integer = 0
    Dim butViewClassList(1) As ButtonProperties
    Dim pnlview_Classlist As pnl_SimplePanel
    Dim but_viewClassList(1) As but_SimpleButton

    'Update Data
    Public Shared DownloadDetails_Holder As pnl_SimplePanel
    Public Shared pnlDownloadDetails As pnl_SimplePanel

    Public Shared progressBar_Holder As pnl_SimplePanel
    Public Shared progressBar As pnl_SimplePanel
    Dim SelectedClassIndex As Integer = -1

    Dim List_Holder As pnl_SimplePanel
    Dim pnlList_Holder As pnl_SimplePanel
    Dim pnlList As pnl_SimplePanel
    Dim pnlListScroll As pnl_SimplePanel
    Dim ListUpArrow As but_IndentedRound
    Dim ListDwnArrow As but_IndentedRound
    Dim NoOfVisibleListButs As Integer = 6
    Dim NoOfListButs As Integer = 0
    Dim ListTopbut As Integer = 0
    Dim butSelectAll As but_SimpleButton
    Dim View_List(3) As ButtonProperties
    Dim pnlview_List As pnl_SimplePanel
    Dim pnlview_Class As pnl_SimplePanel
    Dim butview_List(3) As but_SimpleButton

    Dim Details_Holder As pnl_SimplePanel
    Dim pnlDetails As pnl_SimplePanel
    Dim pnlTitle As pnl_SimplePanel
    Dim graphic_holder As pnl_SimplePanel
    Dim View_Graphic(2) As ButtonProperties
    Dim pnlview_Graphic As pnl_SimplePanel
    Dim butView_Graphic(2) As but_SimpleButton

    Dim CommandPath As String = String.Empty
    Private Header_Panel As New pnl_SimplePanel
    Private Logo_new As New pnl_SimplePanel
    Private but_back_new As New but_IndentedRound
    Dim MenuArray(6) As String
    '   Please maintain the integrity of the menu array construction - see declarations for more info
    Public but_Menu(9) As but_SimpleButton
    Private pnl_Menu As pnl_SimplePanel

    Private Enum Orientation
        horizontal = 0
        vertical_base = 1
        vertical_right = 2
    End Enum

    Private Enum GraphicView
        Mat
        Top
        Front
        FirstAvailable
        None
    End Enum

    Public Enum UpdatesPanelType
        Check
        Download
        Install
    End Enum

    Dim infoTop As Integer = sn(20)
    Dim infoLeft As Integer = sn(10)

    Private but_UpdateClassList As List(Of but_ListButton)
    Private but_UpdateList As List(Of but_ListButton)
    Private but_UpdateSelectList As List(Of but_ListButton)

    Dim activeClassListBut As but_ListButton = Nothing
    Dim activeListBut As but_ListButton = Nothing

    ' this holds details for the graphic panel and buttons
    Private graphic(4) As String
    '   0) = mat
    '   1) = top
    '   2) = front
    '   3) = tool graphic

    ' This holds all the info panels for display
    ' 0 = Class Name : left/Right
    ' 1 = Class Decsription : Fill/Center
    ' 2 = Class Path : Left/Top/width

    Private UpdateInfoPanel() As pnl_SimpleText

    Public Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture

        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.UserPaint, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        WindowState = FormWindowState.Maximized
        Me.Opacity = 1.0
        MaxSize = True
        PageMenu_Pos = "Top"
        AspectRatio = "3:2"

        Visible = True
        Header_New.SetSize_New(Me, False, False, False, False)
        SysTools.SetPos(Me)
        Show()
        BringToFront()

        ' Set action buttons to disabled
        Header_New.HeaderButtons_Enabled(False, but_back_new)
        Dim ConnectionCOMQuit As Boolean = True
        Dim commands As String() = System.Environment.GetCommandLineArgs()

        Default_CommsType = daltaRaCommon.EnumCommsType.USB

        'Check to see if command arguments have been passed
        'e.g. command line arguments : "install-from=C:/Updates"
        run_Mode = RunMode.Download
        If Directory.Exists(daltaRaSpecialFolders.UpdatesFolder_ManualLoad) Then
            If Directory.GetFiles(daltaRaSpecialFolders.UpdatesFolder_ManualLoad).Length = 2 Then
                ConnectionCOMQuit = False
                LoadPath = daltaRaSpecialFolders.UpdatesFolder_ManualLoad
                run_Mode = RunMode.LoadFirmware
            End If
        ElseIf Not IsNothing(commands) Then
            If commands(0) <> "" Then
                CommandPath = commands(0)
                If commands.Count > 1 Then
                    If commands(1).ToUpper.StartsWith("INSTALL") Then
                        run_Mode = RunMode.Install
                    ElseIf commands(1).ToUpper.StartsWith("LOAD") Then
                        run_Mode = RunMode.LoadFirmware
                        If commands(1).Contains("=") Then
                            LoadPath = SysTools.GetSplit(1, commands(1), "=", False)
                        Else
                            LoadPath = Path.Combine(daltaRaSpecialFolders.UpdatesFolder_Available, "Firmware")
                        End If
                    End If

                End If
                If commands.Count >= 2 Then
                    If commands(1).Contains("=") Then
                        If (commands.Count > 2) AndAlso (commands(2) <> "") Then
                            Default_CommsType = [Enum].Parse(GetType(daltaRaCommon.EnumCommsType), commands(2))
                        End If
                    End If
                End If
            End If
        End If

        If run_Mode = RunMode.LoadFirmware Then
            frmFirmwareUpdate.LoadForm(ConnectionCOMQuit)
            frmFirmwareUpdate.ShowDialog(Me)
            Exit Sub
        ElseIf run_Mode = RunMode.Install Then
            LoadForm_InstallManager(SysTools.GetSplit(1, commands(1), "=", False))
            Exit Sub
        ElseIf run_Mode = RunMode.Download Then
            Dim manage_Option As Update_Module.eUpdateType = Update_Module.eUpdateType.All

            If commands.Count > 3 Then
                If commands(3) <> "" Then
                    manage_Option = [Enum].Parse(GetType(Update_Module.eUpdateType), commands(3))
                End If
            End If
            LoadForm_DownloadsManager(manage_Option)
            Exit Sub
        End If

    End Sub

#Region "Update Manager - Download and Installation"

    Private Sub LoadForm_DownloadsManager(Optional UType As Update_Module.eUpdateType = eUpdateType.Selected)


        DrawHeader_New("Updates Manager//Download Updates")
        UpdateType = UType
        Me.Refresh()

        DisplayPageMenu()
        ManageDownloads()

        If UpdateType = eUpdateType.All Then
            DoUpdates_Check()
        Else
            DoUpdates_Check()

        End If

        DownloadDetails_Holder.Visible = False
        Header_New.HeaderButtons_Enabled(True, but_back_new)

    End Sub


    Private Sub LoadForm_InstallManager(Optional updatesPath_From As String = "C:")

        DrawHeader_New("Updates Manager//Install Updates")
        Me.Refresh()

        DisplayPageMenu()
        Header_New.HeaderButtons_Enabled(True, but_back_new)

        If updatesPath_From.Length <= 3 Then
            updatesPath_From = Path.Combine(updatesPath_From, "daltaRa", "Updates", "Available")
        End If

        CheckPathExists(updatesPath_From)
        DoUpdates_Installation(updatesPath_From)

    End Sub

    Private Sub DrawHeader_New(ByVal header As String)

        Header_New.DrawPageHeader_New(Me, Logo_new, Header_Panel, but_back_new)
        Header_New.HeaderText(Header_Panel, header)

    End Sub

    Private Sub DisplayPageMenu()

        If UpdateType = eUpdateType.Selected Then
            MenuArray(5) = "0,Download Updates,Download,Blue," & 19.ToString
            Page_Menus_New.DrawMenu_New(Me, but_Menu, pnl_Menu, MenuArray)
            pnl_Menu.ColorFillSolid = Color.Transparent
        End If


    End Sub

    Public Sub PageMenu_Click_New(ByVal sender As but_SimpleButton, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.PageMenu_Click_New
        Dim menuTag As String = CType(sender.Tag, String).ToLower

        Select Case menuTag
            Case "download"
                DoUpdates_Download()
        End Select


    End Sub

    Private Sub CheckPathExists(ByVal updatesPath As String)
        Dim driveletter As String = Path.GetPathRoot(updatesPath)
        Dim matched As Boolean = False

        Do Until matched = True
            Select Case DriveType(driveletter)
                Case System.IO.DriveType.Unknown
                    '   Notify user Updates couldnt be found with option to continue to connect/start
                    FrmDialog.DisplayMessage("The Folder with the available updates could not be found" & vbCrLf &
                            "If this is a removable drive please connect it to a USB port on this tablet" & vbCrLf &
                                     " and try again...", "Cancel|OK", Nothing, "Select 'Cancel' to continue without installing Updates")
                    FrmDialog.ShowDialog(Me)

                    If dialogReply = DialogResult.Cancel Then
                        Me.Close()
                        Me.Dispose()
                        End
                    End If
                Case Else
                    matched = True
            End Select
        Loop

    End Sub

    Private Sub DoUpdates_Check()
        Dim QtyAvailableUpdates As Integer = 0
        Dim readData As DownloadDetails = New DownloadDetails
        Dim classNames As New List(Of String)

        DrawUpdatesPanels(UpdatesPanelType.Check)
        DownloadDetails_Holder.Visible = True
        DownloadDetails_Holder.Refresh()
        classNames = ListofUpdateClasses()
        '   Check the Graphics AND Available folders exist
        CheckFolderExists(UpdatesFolder_Graphics, False)
        CheckFolderExists(UpdatesFolder_Available, False)


        For Each className As String In classNames        ' Pass the filepath and filename searched for 
            Console.WriteLine("    * {0}  ", className)
            '   'if the folder for a specific UpdateType does NOT exist then check whether there is an update available on the web server
            Dim TypeIndex As Integer = [Enum].Parse(GetType(UpdateClasses), className)

            DownloadDetails_Holder.Text = $"Checking for Updates : {className}"
            DownloadDetails_Holder.AuxText = $"Found: {0}"
            DownloadDetails_Holder.Refresh()

            readData = DownloadFiles_JSON(className.ToLower, UpdatesFolder_Available, TypeIndex, False)

            DownloadDetails_Holder.Text = String.Empty
            DownloadDetails_Holder.AuxText = String.Empty
            pnlDownloadDetails.Text = String.Empty

            DownloadDetails_Holder.Refresh()

            If readData.Count > 0 Then
                Add_UpdateClassList(className, readData.Count, 0)
                QtyAvailableUpdates += readData.Count
            End If

            Update_Data.Add(New List(Of UpdateData))
            Update_Data(TypeIndex) = UpdateReadData

        Next

        If QtyAvailableUpdates = 0 Then
            DownloadDetails_Holder.Visible = False
            ClassList_Holder.Visible = False
            DrawHeader_New("Updates Manager//")
            FrmDialog.DisplayMessage("No Updates are available for your system", "OK", Me, "Select 'OK' to exit the Updates Manager application")
            FrmDialog.ShowDialog(Me)
            End
        End If
    End Sub

    Private Sub DoUpdates_Download()
        Dim UpdateType As UpdateClasses
        Dim installDir As String = String.Empty
        Dim graphicsDir As String = String.Empty
        Dim UpdateDir As String = String.Empty
        Dim filePath As String = String.Empty
        Dim DownloadDetails As String = String.Empty
        Dim SelectedQty As Integer = SelectedCount()

        DrawUpdatesPanels(UpdatesPanelType.Download)
        DownloadDetails_Holder.Text = $"Downloading {SelectedQty} Updates"
        progressBar.Width = 0
        DownloadDetails_Holder.Visible = True
        DownloadDetails_Holder.Refresh()

        ' progress bar related values
        Dim ProgressCount As Integer = 0
        ' cycle through the Update_Data collection of classes
        For UClass = 0 To Update_Data.Count - 1
            ' cycle through the Update data of each class 
            For UItem = 0 To Update_Data(UClass).Count - 1

                ' check to see if this update has been selected
                If Update_Data(UClass)(UItem).DoUpdate Then

                    UpdateType = Update_Data(UClass)(UItem).ClassID
                    installDir = UpdateType.ToString
                    graphicsDir = String.Empty
                    ProgressCount += 1
                    DownloadDetails_Holder.Text = $"Downloading {ProgressCount} of {SelectedQty} Updates"
                    DownloadDetails = $"Downloading {UpdateType} Update : {Path.GetFileNameWithoutExtension(Update_Data(UClass)(UItem).DownloadURL)}"
                    pnlDownloadDetails.Text = DownloadDetails

                    DownloadDetails_Holder.Refresh()

                    ' setup the file paths and directory structures for the different update types
                    Select Case UpdateType
                        Case UpdateClasses.AccessoryClasses
                            installDir = "AccessoryClasses"
                            graphicsDir = "AccessoryImages"
                        Case UpdateClasses.RackClasses
                            installDir = "RackClasses"
                            graphicsDir = "RackImages"
                        Case UpdateClasses.Software
                            installDir = Path.Combine("Software", Update_Data(UClass)(UItem).InstallDir)
                        Case UpdateClasses.SubToolClasses
                            installDir = "SubToolClasses"
                            graphicsDir = "SubToolImages"
                        Case UpdateClasses.ToolClasses
                            installDir = "ToolClasses"
                            graphicsDir = "ToolImages"
                        Case UpdateClasses.Firmware

                        Case UpdateClasses.Workflows

                    End Select


                    UpdateDir = Path.Combine(UpdatesFolder_Available, installDir)
                    filePath = Path.Combine(UpdateDir, Path.GetFileName(Update_Data(UClass)(UItem).DownloadURL))

                    ' do the actual download and hashcheck sequence
                    Dim attempt As Integer = 0
                    Do
                        attempt += 1
                        If attempt > 1 Then
                            pnlDownloadDetails.Text = $"{DownloadDetails}(Attempt {attempt}"
                        End If

                        ' delete any current target file then do the download
                        If File.Exists(filePath) Then File.Delete(filePath)
                        DownloadFile(Update_Data(UClass)(UItem).DownloadURL, UpdateDir)

                        ' Does this update class need hashchecking? If yes do check...
                        If Update_Data(UClass)(UItem).HashString.Trim() > String.Empty Then
                            If ReturnHash(filePath).ToUpper = Update_Data(UClass)(UItem).HashString.ToUpper Then
                                ' we have a fineT download exit loop
                                Exit Do
                            End If
                        Else
                            ' No, no hashcheck needed exit loop
                            Exit Do
                        End If
                        ' This download must be acceptable - it didnt pass a hashcheck
                        If attempt = 4 Then
                            If File.Exists(filePath) Then File.Delete(filePath)
                            FrmDialog.DisplayMessage($"An error occured while downloading file: {Path.GetFileName(Update_Data(UClass)(UItem).DownloadURL)}", "OK", Nothing, "Downloaded file appears to be corrupted")
                            FrmDialog.ShowDialog(Me)
                            Exit Do
                        End If

                    Loop Until attempt > 4

                    If graphicsDir > String.Empty Then
                        Dim UpdateFileName As String = Path.GetFileName(Update_Data(UClass)(UItem).DownloadURL)

                        Dim BaseName As String = Path.GetFileNameWithoutExtension(Update_Data(UClass)(UItem).DownloadURL)
                        Dim filenames() As String = Directory.GetFiles(UpdatesFolder_Graphics)
                        Dim extname As String = SysTools.GetSplit(1, UpdateFileName, "-", False)



                        Dim graphicFNDir = Path.Combine(UpdateDir, graphicsDir, $"{extname} Images")
                        Dim orientationName = String.Empty

                        For Each graphicFile As String In filenames
                            If graphicFile.Contains(BaseName) Then
                                If graphicFile.ToUpper.EndsWith(".BMPF") Or graphicFile.ToUpper.EndsWith(".BMP") Then
                                    orientationName = "Front"
                                ElseIf graphicFile.ToUpper.EndsWith(".BMPT") Then
                                    orientationName = "Top"
                                ElseIf graphicFile.ToUpper.EndsWith(".BMPM") Then
                                    orientationName = "Mat"
                                End If
                            End If
                            If orientationName > String.Empty Then
                                Dim graphicFileName = Path.Combine(graphicFNDir, $"{extname}_{orientationName}.bmp")
                                CheckFolderExists(graphicFNDir, False)

                                Try
                                    pnlDownloadDetails.Text = $"Moving Graphics File: {BaseName}"
                                    DownloadDetails_Holder.Refresh()
                                    File.Move(graphicFile, graphicFileName)
                                Catch
                                End Try
                            End If
                        Next

                        ' update the progress bar...
                    End If

                    progressBar.Width = (ProgressCount / SelectedQty) * progressBar_Holder.Width

                End If

                progressBar_Holder.Refresh()
            Next
        Next

        ' post progress - done with all downloads / installs

        DownloadDetails_Holder.Visible = False
        ClassList_Holder.Visible = False
        Dim msg As String = String.Empty

        If IsRemovableDrive(Drive) Then
            msg = "Selected DALTARA updates have been download to this removable drive" & vbCrLf &
                  "To install the selected updates insert this drive into a USB port on the DALTARA Control Tablet" & vbCrLf &
                  "and restart the software"

        Else
            msg = "To install the selected updates restart the DALTARA AXIS software"
        End If
        FrmDialog.DisplayMessage(msg, "OK", Nothing, "")
        FrmDialog.ShowDialog()
        Me.Close()
        Me.Dispose()
        End

    End Sub

    Private Sub DoALLDOWNLOADS()

        Dim QtyAvailableUpdates As Integer = 0

        Dim classNames As New List(Of String)

        DrawUpdatesPanels(UpdatesPanelType.Check)
        DownloadDetails_Holder.Visible = True
        DownloadDetails_Holder.Refresh()
        classNames = ListofUpdateClasses()

        '   Check the Graphics AND Available folders exist
        CheckFolderExists(UpdatesFolder_Graphics, False)
        CheckFolderExists(UpdatesFolder_Available, False)


        For Each className As String In classNames        ' Pass the filepath and filename searched for 
            Console.WriteLine("    * {0}  ", className)
            '   'if the folder for a specific UpdateType does NOT exist then check whether there is an update available on the web server
            Dim TypeIndex As Integer = [Enum].Parse(GetType(UpdateClasses), className)

            DownloadDetails_Holder.Text = $"Checking for Updates : {className}"
            DownloadDetails_Holder.AuxText = $"Found: {0}"
            DownloadDetails_Holder.Refresh()

            DownloadFileDetails_JSON(className.ToLower, TypeIndex)

        Next

        If QtyAvailableUpdates = 0 Then
            DownloadDetails_Holder.Visible = False
            ClassList_Holder.Visible = False
            DrawHeader_New("Updates Manager//")
            FrmDialog.DisplayMessage("No Updates are available for your system", "OK", Me, "Select 'OK' to exit the Updates Manager application")
            FrmDialog.ShowDialog(Me)
            End
        End If

    End Sub

    Private Sub DoUpdates_Download_All()
        Dim UpdateType As UpdateClasses
        Dim installDir As String = String.Empty
        Dim graphicsDir As String = String.Empty
        Dim UpdateDir As String = String.Empty
        Dim filePath As String = String.Empty
        Dim DownloadDetails As String = String.Empty
        Dim SelectedQty As Integer = SelectedCount()

        DrawUpdatesPanels(UpdatesPanelType.Download)
        DownloadDetails_Holder.Text = $"Downloading {SelectedQty} Updates"
        progressBar.Width = 0
        DownloadDetails_Holder.Visible = True
        DownloadDetails_Holder.Refresh()

        ' progress bar related values
        Dim ProgressCount As Integer = 0

        ' cycle through the Update_Data collection of classes
        For UClass = 0 To Update_Data.Count - 1
            ' cycle through the Update data of each class 
            For UItem = 0 To Update_Data(UClass).Count - 1

                ' check to see if this update has been selected
                If Update_Data(UClass)(UItem).DoUpdate Then

                    UpdateType = Update_Data(UClass)(UItem).ClassID
                    installDir = UpdateType.ToString
                    graphicsDir = String.Empty
                    ProgressCount += 1
                    DownloadDetails_Holder.Text = $"Downloading {ProgressCount} of {SelectedQty} Updates"
                    DownloadDetails = $"Downloading {UpdateType} Update : {Path.GetFileNameWithoutExtension(Update_Data(UClass)(UItem).DownloadURL)}"
                    pnlDownloadDetails.Text = DownloadDetails

                    DownloadDetails_Holder.Refresh()

                    ' setup the file paths and directory structures for the different update types
                    Select Case UpdateType
                        Case UpdateClasses.AccessoryClasses
                            installDir = "AccessoryClasses"
                            graphicsDir = "AccessoryImages"
                        Case UpdateClasses.RackClasses
                            installDir = "RackClasses"
                            graphicsDir = "RackImages"
                        Case UpdateClasses.Software
                            installDir = "Software\" & Update_Data(UClass)(UItem).InstallDir
                        Case UpdateClasses.SubToolClasses
                            installDir = "SubToolClasses"
                            graphicsDir = "SubToolImages"
                        Case UpdateClasses.ToolClasses
                            installDir = "ToolClasses"
                            graphicsDir = "ToolImages"
                        Case UpdateClasses.Firmware

                        Case UpdateClasses.Workflows

                    End Select


                    UpdateDir = Path.Combine(UpdatesFolder_Available, installDir)
                    filePath = $"{UpdateDir}\{Path.GetFileName(Update_Data(UClass)(UItem).DownloadURL)}"

                    ' do the actual download and hashcheck sequence
                    Dim attempt As Integer = 0
                    Do
                        attempt += 1
                        If attempt > 1 Then
                            pnlDownloadDetails.Text = $"{DownloadDetails}(Attempt {attempt}"
                        End If

                        ' delete any current target file then do the download
                        If File.Exists(filePath) Then File.Delete(filePath)
                        DownloadFile(Update_Data(UClass)(UItem).DownloadURL, UpdateDir)

                        ' Does this update class need hashchecking? If yes do check...
                        If Update_Data(UClass)(UItem).HashString.Trim() > String.Empty Then
                            If ReturnHash(filePath).ToUpper = Update_Data(UClass)(UItem).HashString.ToUpper Then
                                ' we have a fineT download exit loop
                                Exit Do
                            End If
                        Else
                            ' No, no hashcheck needed exit loop
                            Exit Do
                        End If
                        ' This download must be acceptable - it didnt pass a hashcheck
                        If attempt = 4 Then
                            If File.Exists(filePath) Then File.Delete(filePath)
                            FrmDialog.DisplayMessage($"An error occured while downloading file: {Path.GetFileName(Update_Data(UClass)(UItem).DownloadURL)}", "OK", Nothing, "Downloaded file appears to be corrupted")
                            FrmDialog.ShowDialog(Me)
                            Exit Do
                        End If

                    Loop Until attempt > 4

                    If graphicsDir > String.Empty Then
                        Dim UpdateFileName As String = Path.GetFileName(Update_Data(UClass)(UItem).DownloadURL)

                        Dim BaseName As String = Path.GetFileNameWithoutExtension(Update_Data(UClass)(UItem).DownloadURL)
                        Dim filenames() As String = Directory.GetFiles(UpdatesFolder_Graphics)
                        Dim extname As String = SysTools.GetSplit(1, UpdateFileName, "-", False)

                        Dim graphicFNDir = Path.Combine(UpdateDir, graphicsDir, $"{extname} Images")
                        Dim orientationName = String.Empty

                        For Each graphicFile As String In filenames
                            If graphicFile.Contains(BaseName) Then
                                If graphicFile.ToUpper.EndsWith(".BMPF") Or graphicFile.ToUpper.EndsWith(".BMP") Then
                                    orientationName = "Front"
                                ElseIf graphicFile.ToUpper.EndsWith(".BMPT") Then
                                    orientationName = "Top"
                                ElseIf graphicFile.ToUpper.EndsWith(".BMPM") Then
                                    orientationName = "Mat"
                                End If
                            End If
                            If orientationName > String.Empty Then
                                Dim graphicFileName = $"{graphicFNDir}\{extname}_{orientationName}.bmp"
                                CheckFolderExists(graphicFNDir, False)

                                Try
                                    pnlDownloadDetails.Text = $"Moving Graphics File: {BaseName}"
                                    DownloadDetails_Holder.Refresh()
                                    File.Move(graphicFile, graphicFileName)
                                Catch
                                End Try
                            End If
                        Next

                        ' update the progress bar...
                    End If

                    progressBar.Width = (ProgressCount / SelectedQty) * progressBar_Holder.Width

                End If

                progressBar_Holder.Refresh()
            Next
        Next

        ' post progress - done with all downloads / installs

        DownloadDetails_Holder.Visible = False
        ClassList_Holder.Visible = False
        Dim msg As String = String.Empty

        If IsRemovableDrive(Drive) Then
            msg = "Selected DALTARA updates have been download to this removable drive" & vbCrLf &
                  "To install the selected updates insert this drive into a USB port on the DALTARA Control Tablet" & vbCrLf &
                  "and restart the software"

        Else
            msg = "To install the selected updates restart the DALTARA AXIS software"
        End If
        FrmDialog.DisplayMessage(msg, "OK", Nothing, "")
        FrmDialog.ShowDialog()
        Me.Close()
        Me.Dispose()
        End

    End Sub

    Private Sub DoUpdates_Installation(updatesPath As String)

        Dim SelectedQty As Integer = SelectedCount()

        DrawUpdatesPanels(UpdatesPanelType.Install)
        DownloadDetails_Holder.Text = $"Installing {SelectedQty} Updates"
        progressBar.Width = 0
        DownloadDetails_Holder.Visible = True
        DownloadDetails_Holder.Refresh()
        Dim FromFilePath As String = String.Empty
        Dim ToFilePath As String = String.Empty
        Dim SoftwareFound As Boolean = False
        Dim FirmwareFound As Boolean = False
        Dim GraphicSourcePath = Path.Combine(updatesPath, "Graphics")

        ' Code SHOULD be able to read updates from any subfolder that exists in the available updates. 
        ' subfolders should be set to the EXACT dir name in the baseunit   e.g. "tools", "racks", "Firmware", "Software", "Workflows"
        ' The top level files should be the eprepx86.exe and eprepamd.etc

        Dim UpdatesDir As New DirectoryInfo(updatesPath)
        For Each subDir In UpdatesDir.GetDirectories

            Dim sourcefiles As String() = Directory.GetFiles(subDir.FullName)

            For Each sourceFile In sourcefiles
                Try
                    FromFilePath = sourceFile
                    ToFilePath = Path.Combine(updatesPath, Path.GetFileName(sourceFile))

                    ' review the subdir foldername for certain system updates and do work related to the particular type if needed

                    Select Case subDir.Name
                        Case "AccessoryClasses"
                            FileMove(FromFilePath, ToFilePath)
                            UpdateGraphics(GraphicSourcePath, sourceFile)
                        Case "Help"
                            FileMove(FromFilePath, ToFilePath)
                        Case "Instructions"
                            FileMove(FromFilePath, ToFilePath)
                        Case "RackClasses"
                            FileMove(FromFilePath, ToFilePath)
                        Case "Settings"
                            FileMove(FromFilePath, ToFilePath)
                        Case "SubToolClasses"
                            FileMove(FromFilePath, ToFilePath)
                        Case "Tasks"
                            FileMove(FromFilePath, ToFilePath)
                        Case "ToolClasses"
                            FileMove(FromFilePath, ToFilePath)
                        Case "Workflows"
                            FileMove(FromFilePath, ToFilePath)

                        Case "Firmware"
                            FileMove(FromFilePath, ToFilePath)
                            FirmwareFound = True
                        Case "Software"
                            FileMove(FromFilePath, ToFilePath)
                            SoftwareFound = True
                    End Select

                Catch
                End Try

            Next

        Next

        ' check to see if an daltaRa System update exists and update if necessary
        If SoftwareFound Then
            DoSoftwareUpdate(updatesPath)
        End If

        If FirmwareFound Then
            LoadPath = updatesPath
            frmFirmwareUpdate.LoadForm(True)
            frmFirmwareUpdate.ShowDialog(Me)
        End If

        FrmDialog.DisplayMessage("Press OK to Exit and Restart DALTARA AXIS software now", "Cancel|OK", Nothing, "")
        FrmDialog.ShowDialog()
        If dialogReply = DialogResult.OK Then
            Dim sPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Dim myProcess As New Process()
            myProcess.StartInfo.FileName = Path.Combine(sPath, "daltaRaApp.exe")
            myProcess.StartInfo.Arguments = $"Install:{updatesPath}"
            myProcess.Start()
        End If
        Me.Close()
        Me.Dispose()
        End

    End Sub

    Private Sub FileMove(fromPath As String, toPath As String)
        If File.Exists(toPath) Then File.Delete(toPath)
        File.Move(fromPath, toPath)
    End Sub

    Private Sub UpdateGraphics(graphicsPath As String, classID As String)

    End Sub

    Private Sub DoSoftwareUpdate(ByVal updatePath As String)
        Dim tempFiles As List(Of String)
        Dim updateFiles As List(Of String)

        Dim localFolder As String = BaseDirectory
        tempFiles = System.IO.Directory.GetFiles(localFolder).Select(AddressOf Path.GetFileName).ToList()
        updateFiles = System.IO.Directory.GetFiles(updatePath).Select(AddressOf Path.GetFileName).ToList()
        If (Not updateFiles.Contains("setup.exe")) Then
            For Each fileName In updateFiles
                If tempFiles.Contains(fileName) Then
                    System.IO.File.Delete(Path.Combine(localFolder, fileName))
                End If

                System.IO.File.Copy(Path.Combine(updatePath, fileName), Path.Combine(localFolder, fileName))
            Next
        End If

    End Sub

#End Region

    Private Function IsRemovableDrive(DriveLetter As String) As Boolean
        For Each Drive As System.IO.DriveInfo In My.Computer.FileSystem.Drives
            If Drive.Name = DriveLetter AndAlso Drive.DriveType = System.IO.DriveType.Removable Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function CheckForInternetConnection() As Boolean
        Try
            Dim webClient As System.Net.WebClient = New System.Net.WebClient()
            webClient.OpenRead(My.Settings.UpdateServer)
            Return True
        Catch
            Return False
        End Try
    End Function


    Private Sub ManageDownloads()

        Do Until CheckForInternetConnection()

            FrmDialog.DisplayMessage($"Internet connection on this device was not detected{Environment.NewLine}" &
                                     "Connect to the internet and select 'OK' to try again", "Cancel|OK", Me, "")
            FrmDialog.ShowDialog(Me)

            If dialogReply = DialogResult.Cancel Then
                End
            End If
        Loop

        DrawClassListEditor()
        DrawListEditor()
        DrawDetails()

    End Sub


    Public Sub DrawClassListEditor()
        Updating = True
        fwidth = sn(250)

        'List of Updates To do after scan of internet for updates
        If ClassList_Holder Is Nothing Then
            ClassList_Holder = New pnl_SimplePanel
            With ClassList_Holder

                .Parent = Me
                Set_SimplePanel_New(ClassList_Holder)

                .ColorFillSolid = Skin.Panels.PanelColor
                .Corners.All = Skin.Panels.PanelCornerRadius
                .Width = fwidth + sn(50)
                .Top = Skin.Background.FramePos_top + sn(50)
                .Height = Skin.Background.FrameSize_Height - sn(80)
                .Left = Skin.Background.FramePos_left + sn(20)

                .TextAlign = ContentAlignment.TopRight
                .TextMargin = New Padding(0, sn(20), sn(85), 0)
                .ForeColor = Skin.LightGray
                .Font = New Font("Arial Narrow", sn(8), FontStyle.Regular)

                .Text = ""
                .Visible = False
            End With

            pnlClassList = New pnl_SimplePanel
            With pnlClassList
                NoOfVisibleClassListButs = 9
                .Parent = ClassList_Holder
                Set_SimplePanel_New(pnlClassList)
                .BorderShow = False
                .Top = sn(40)
                .Left = sn(5)
                .Name = "List Holder Panel"
                .Width = fwidth - .Left
                .Height = (NoOfVisibleClassListButs + 1) * butheight
            End With

            ' First - create scrollingPanel
            pnlClassListScroll = New pnl_SimplePanel
            With pnlClassListScroll
                .Visible = True
                .Parent = pnlClassList
                Set_SimplePanel_New(pnlClassListScroll)
                .Top = 0
                .Left = 0
                .Name = "Scrolling Panel"
                .Width = pnlClassList.Width - .Left
            End With

            ClassListUpArrow = New but_IndentedRound
            With ClassListUpArrow
                .Parent = ClassList_Holder
                Set_ArrowButton_New(ClassListUpArrow, ButtonDirection.Up)

                .Enabled = False
                .Tag = "List"
                .Width = sn(40)
                .Height = sn(40)
                .Left = ClassList_Holder.Width - .Width - sn(7)
                .Top = pnlClassList.Top + pnlClassList.Height / 2 - .Height - sn(10)
                .BringToFront()
                AddHandler .ButCLick, AddressOf UP_ClassListArrow_Click
            End With

            ClassListDwnArrow = New but_IndentedRound
            With ClassListDwnArrow
                Set_ArrowButton_New(ClassListDwnArrow, ButtonDirection.Down)
                .Parent = ClassList_Holder

                .Enabled = False
                .Tag = "List"
                .Width = sn(40)
                .Height = sn(40)
                .Left = ClassList_Holder.Width - .Width - sn(7)
                .Top = pnlClassList.Top + pnlClassList.Height / 2 + sn(10)
                .BringToFront()
                AddHandler .ButCLick, AddressOf DWN_ClassListArrow_Click
            End With
        End If

        'This is just a temporary measure, this holder needs only to be visible once the initial udates are loaded for the first time


        pnlview_Class = New pnl_SimplePanel
        With pnlview_Class
            .Parent = ClassList_Holder
            .Height = ClassList_Holder.Height - (pnlClassList.Top + pnlClassList.Height) - sn(10)
            Set_SimplePanel_New(pnlview_Class)
            .Left = sn(15)
            .Top = pnlClassList.Top + pnlClassList.Height + sn(5)
            .Width = ClassList_Holder.Width - sn(30)
            .Enabled = True
        End With

        View_List(0) = New ButtonProperties(50, True, "Select All", "Select", ButtonProperties.eHLStyle.Normal, Permissions.EnumPermission.Updates)
        View_List(1) = New ButtonProperties(50, True, "Deselect All", "Deselect", ButtonProperties.eHLStyle.Normal, Permissions.EnumPermission.Updates)
        FunctionButtons.CreateMenuStrip_new(pnlview_Class, View_List, butview_List, MeasureType.Percentage, 0, 1, 0, 0, 0, 0)

        For buttonplace = 0 To 1
            With butview_List(buttonplace)
                .Font = New Font("Arial Narrow", sn(10), FontStyle.Regular)
                AddHandler .ButMouseUp, AddressOf SelectAll_Class
            End With
        Next

        ClassList_Holder.Visible = True
        ClassList_Holder.Refresh()


    End Sub

    Public Sub DrawUpdatesPanels(type As UpdatesPanelType)

        DownloadDetails_Holder = New pnl_SimplePanel
        With DownloadDetails_Holder

            .Parent = Me
            Set_SimplePanel_New(DownloadDetails_Holder)

            .ColorFillSolid = Skin.Panels.PanelColor
            .Corners.UpperRight = sn(20)
            .Corners.LowerRight = sn(20)
            .Style = pnl_SimplePanel.eStyle.Vars
            .AuxSpacePercent = 30
            .TextAlign = ContentAlignment.TopLeft
            .TextMargin = New Padding(0, sn(5), 0, 0)
            .ForeColor = Skin.Orange
            .AuxTextAlign = ContentAlignment.TopRight
            .AuxTextMargin = New Padding(0, sn(5), sn(10), 0)
            .AuxForeColor = Skin.LightestWhite

            ' Install mode has no class list; it centres the panel below.
            If type <> UpdatesPanelType.Install Then .Top = ClassList_Holder.Top + ClassList_Holder.Corners.UpperLeft + 1
            .Height = sn(100)
            If type <> UpdatesPanelType.Install Then .Left = ClassList_Holder.Left + ClassList_Holder.Width
            .Width = sn(400)
            .Visible = False

        End With

        ' Details of the download/install
        pnlDownloadDetails = New pnl_SimplePanel
        With pnlDownloadDetails
            .Parent = DownloadDetails_Holder
            Set_SimplePanel_New(pnlDownloadDetails)
            .Style = pnl_SimplePanel.eStyle.Vars
            .TextAlign = ContentAlignment.MiddleLeft
            .ForeColor = Skin.LightestWhite
            .Top = sn(30)
            .Height = sn(40)
            .Left = 0
            .Width = DownloadDetails_Holder.Width - .Left - sn(10)
            .Corners.UpperRight = DownloadDetails_Holder.Corners.UpperRight
            .Corners.LowerRight = DownloadDetails_Holder.Corners.LowerRight
        End With

        progressBar_Holder = New pnl_SimplePanel
        With progressBar_Holder
            .Parent = DownloadDetails_Holder
            Set_SimplePanel_New(progressBar_Holder)
            .BorderShow = True
            .BorderWidth = 1
            .BorderColor = Skin.DarkOrange
            .Height = sn(10)
            .Top = DownloadDetails_Holder.Height - .Height - sn(10)
            .Left = 0
            .Width = DownloadDetails_Holder.Width - .Left - sn(10)
            .Corners.All = 0
        End With

        progressBar = New pnl_SimplePanel
        With progressBar
            .Parent = progressBar_Holder
            Set_SimplePanel_New(progressBar)
            .ColorFillSolid = Skin.DarkOrange
            .Height = progressBar_Holder.Height
            .Top = 0
            .Left = 0
            .Width = 0
            .Corners.All = 0
        End With

        Select Case type
            Case UpdatesPanelType.Check
                With DownloadDetails_Holder
                    .Corners.UpperLeft = 0
                    .Corners.LowerLeft = 0
                    .Corners.UpperRight = sn(20)
                    .Corners.LowerRight = sn(20)
                    .Top = ClassList_Holder.Top + ClassList_Holder.Corners.UpperRight + 1
                End With

            Case UpdatesPanelType.Download
                With DownloadDetails_Holder
                    .Corners.UpperLeft = 0
                    .Corners.LowerLeft = 0
                    .Corners.UpperRight = sn(20)
                    .Corners.LowerRight = sn(20)
                    .Top = ClassList_Holder.Top + ClassList_Holder.Height - DownloadDetails_Holder.Height - ClassList_Holder.Corners.LowerRight - 1
                End With
            Case UpdatesPanelType.Install
                With DownloadDetails_Holder
                    .Corners.UpperLeft = sn(20)
                    .Corners.LowerLeft = sn(20)
                    .Corners.UpperRight = sn(20)
                    .Corners.LowerRight = sn(20)
                    .Top = Skin.Background.FramePos_top + Skin.Background.FrameSize_Height / 2 - .Height / 2
                    .Left = Skin.Background.FramePos_left + Skin.Background.FrameSize_Width / 2 - .Width / 2
                    .TextMargin = New Padding(sn(10), sn(5), 0, 0)
                End With
                With progressBar_Holder
                    .Left = sn(10)
                    .Width = DownloadDetails_Holder.Width - .Left - sn(10)
                End With
                With pnlDownloadDetails
                    .Left = sn(10)
                    .Width = DownloadDetails_Holder.Width - .Left - sn(10)
                End With


        End Select

    End Sub

    Public Sub DrawListEditor()
        Updating = True
        fwidth = sn(400)

        'List of Updates To do after scan of internet for updates
        If List_Holder Is Nothing Then
            List_Holder = New pnl_SimplePanel
            With List_Holder

                .Parent = Me
                Set_ListPanel_New(List_Holder, Skin.Panels.PanelColor)

                .Corners.All = 0
                .Corners.UpperRight = Skin.Panels.PanelCornerRadius
                .Corners.LowerRight = Skin.Panels.PanelCornerRadius
                .Width = fwidth
                .Top = ClassList_Holder.Top + sn(25)
                .Height = ClassList_Holder.Height - sn(50)
                .Left = ClassList_Holder.Left + pnlClassList.Left + pnlClassList.Width
                .Text = "Available Rackclass updates"
                .BringToFront()
                .Visible = False

            End With

            pnlList_Holder = New pnl_SimplePanel
            With pnlList_Holder
                NoOfVisibleClassListButs = 9
                .Parent = List_Holder
                Set_SimplePanel_New(pnlList_Holder)
                .ColorFillSolid = Skin.Tools.HLColor
                .Corners.All = sn(20)
                .BorderShow = False
                .Top = sn(10)
                .Left = sn(0)
                .Name = "List Holder Panel"
                .Width = List_Holder.Width - .Left - sn(10)
                .Height = List_Holder.Height - .Top * 2
            End With

            pnlList = New pnl_SimplePanel
            With pnlList
                NoOfClassListButs = 7
                .Parent = pnlList_Holder
                Set_SimplePanel_New(pnlList)
                .BorderShow = False
                .Top = sn(50)
                .Left = sn(10)
                .Width = pnlList_Holder.Width - .Left - sn(46)
                .Height = (NoOfVisibleListButs + 1) * butheight
            End With

            ' First - create scrollingPanel
            pnlListScroll = New pnl_SimplePanel
            With pnlListScroll
                .Visible = True
                .Parent = pnlList
                Set_SimplePanel_New(pnlListScroll)
                .Top = 0
                .Left = 1
                .Width = pnlList.Width - .Left
            End With

            ListUpArrow = New but_IndentedRound
            With ListUpArrow
                .Parent = pnlList_Holder
                Set_ArrowButton_New(ListUpArrow, ButtonDirection.Up)
                .Enabled = True
                .Tag = "List"
                .Width = sn(40)
                .Height = sn(40)
                .Left = pnlList_Holder.Width - .Width - sn(5)
                .Top = pnlList.Top + pnlList.Height / 2 - .Height - sn(10)
                .BringToFront()
                AddHandler .ButCLick, AddressOf UP_ListArrow_Click
            End With


            ListDwnArrow = New but_IndentedRound
            With ListDwnArrow
                Set_ArrowButton_New(ListDwnArrow, ButtonDirection.Down)
                .Parent = pnlList_Holder
                .Enabled = True
                .Tag = "List"
                .Width = sn(40)
                .Height = sn(40)
                .Left = pnlList_Holder.Width - .Width - sn(5)
                .Top = pnlList.Top + pnlList.Height / 2 + sn(10)
                .BringToFront()
                AddHandler .ButCLick, AddressOf DWN_ListArrow_Click
            End With


            ' Creates the panel
            pnlview_List = New pnl_SimplePanel
            With pnlview_List

                .Parent = pnlList_Holder
                .Height = sn(36)
                Set_SimplePanel_New(pnlview_List)
                .Left = pnlList.Left
                .Top = pnlList_Holder.Height - .Height - sn(10)
                .Width = pnlList.Width - sn(30)
                .Enabled = True

            End With


            View_List(2) = New ButtonProperties(50, True, "Select All", "Select", ButtonProperties.eHLStyle.Normal, Permissions.EnumPermission.Updates)
            View_List(3) = New ButtonProperties(50, True, "Deselect All", "Deselect", ButtonProperties.eHLStyle.Normal, Permissions.EnumPermission.Updates)
            FunctionButtons.CreateMenuStrip_new(pnlview_List, View_List, butview_List, MeasureType.Percentage, 2, 3, 0, 0, 0, 0)

            For buttonplace = 2 To 3
                With butview_List(buttonplace)
                    .Font = New Font("Arial Narrow", sn(10), FontStyle.Regular)
                    AddHandler .ButMouseUp, AddressOf SelectAll_List
                End With
            Next
        End If

        ClassList_Holder.Visible = True

    End Sub

    Private Sub DrawDetails()
        Updating = True

        'Display Details
        If Details_Holder Is Nothing Then
            Details_Holder = New pnl_SimplePanel
            With Details_Holder

                .Parent = Me
                Set_ListPanel_New(Details_Holder, Skin.Tools.HLColor)
                .Corners.All = 0
                .Corners.UpperRight = Skin.Panels.PanelCornerRadius
                .Corners.LowerRight = Skin.Panels.PanelCornerRadius
                .Top = List_Holder.Top + pnlList_Holder.Top
                .Height = pnlList_Holder.Height
                .Left = List_Holder.Left + pnlList_Holder.Left + pnlList.Left + pnlList.Width
                .Width = Skin.Background.FramePos_right - .Left - sn(20)
                .Text = "Details"
                .BringToFront()
                .Visible = False
            End With
            pnlDetails = New pnl_SimplePanel
            With pnlDetails
                .Parent = Details_Holder
                Set_SimplePanel_New(pnlDetails)
                .ColorFillSolid = Skin.List.Button
                .Corners.All = sn(20)
                .BorderShow = False
                .Top = sn(20)
                .Left = sn(0)
                .Width = Details_Holder.Width - .Left - sn(20)
                .Height = Details_Holder.Height - .Top * 2
            End With

            graphic_holder = New pnl_SimplePanel
            With graphic_holder
                .Parent = pnlDetails
                Set_SimplePanel_New(graphic_holder)
                .BackgroundImageLayout = ImageLayout.Zoom
            End With

            pnlview_Graphic = New pnl_SimplePanel
            With pnlview_Graphic

                .Parent = pnlDetails

                Set_SimplePanel_New(pnlview_Graphic)
                .Height = sn(20)
                .Top = pnlDetails.Height - .Height - sn(5)
                .Left = sn(5)
                .Width = pnlDetails.Width - .Left * 2
            End With

            View_Graphic(0) = New ButtonProperties(33, True, "Adapter Plate", "mat", ButtonProperties.eHLStyle.List, Permissions.EnumPermission.Updates)
            View_Graphic(1) = New ButtonProperties(34, True, "Top with Rack", "Top", ButtonProperties.eHLStyle.List, Permissions.EnumPermission.Updates)
            View_Graphic(2) = New ButtonProperties(33, True, "Front with Rack", "Front", ButtonProperties.eHLStyle.List, Permissions.EnumPermission.Updates)

            FunctionButtons.CreateMenuStrip_new(pnlview_Graphic, View_Graphic, butView_Graphic, MeasureType.Percentage, 0, 2, 0, 0, 0, 0)

            For buttonplace = 0 To 2
                With butView_Graphic(buttonplace)
                    .Font = New Font("Arial Narrow", sn(10), FontStyle.Regular)
                    AddHandler .ButMouseUp, AddressOf ChangeView
                End With
            Next


        End If

    End Sub

    Private Sub DrawInfoPanels(index As Integer, textPos As pnl_SimpleText.eTextPos, label As String, infoText As String, Optional textStyle As pnl_SimpleText.eTextStyle = pnl_SimpleText.eTextStyle.leftRight, Optional myWidth As Integer = 0)

        ' dim temp height and temp text width
        Dim tempHeight As Integer
        Dim tempTextHeight As Integer
        Dim tempTextWidth As Integer

        Dim VerticalSpacer As Integer = sn(5)

        ' if we havent created one yet or we want to create an Index above the current count - extend the label buttons array.
        If IsEmpty(UpdateInfoPanel) OrElse index > UpdateInfoPanel.Count - 1 Then ReDim Preserve UpdateInfoPanel(index)
        ' create the new button and set it up with the display settings
        If IsNothing(UpdateInfoPanel(index)) Then UpdateInfoPanel(index) = New pnl_SimpleText
        With UpdateInfoPanel(index)
            .Parent = pnlDetails
            Set_Info(UpdateInfoPanel(index))
            .TextStyle = textStyle
            .Textpos = textPos
            .AuxTextAlign = ContentAlignment.MiddleRight
            If index = 0 Then
                .Top = infoTop
            Else
                If textPos = pnl_SimpleText.eTextPos.top Or textPos = pnl_SimpleText.eTextPos.none Then .Top = UpdateInfoPanel(index - 1).Top + UpdateInfoPanel(index - 1).Height + VerticalSpacer Else .Top = UpdateInfoPanel(index - 1).Top + UpdateInfoPanel(index - 1).Height
            End If
            .Left = infoLeft
            If myWidth = 0 Then
                myWidth = pnlDetails.Width - (.Left * 2)
            ElseIf myWidth < 0 Then
                myWidth = pnlDetails.Width - (.Left * 2) + myWidth
            End If
            .Width = myWidth
            tempHeight = sn(24)
            .Height = tempHeight

            .Text = Replace(label, "/n", vbCrLf)
            .AuxText = Replace(infoText, "/n", vbCrLf)

            If textStyle = pnl_SimpleText.eTextStyle.leftRight Then
                tempTextWidth = GetTextWidth(.Text, UpdateInfoPanel(index), Nothing)
                .AuxSpacePercent = 100 - (tempTextWidth / .Width * 100) - 5
                tempTextHeight = GetTextHeight(infoText, UpdateInfoPanel(index), UpdateInfoPanel(index).Font)
                If tempTextHeight > .Height Then
                    .Height = tempTextHeight
                    .TextAlign = ContentAlignment.TopLeft
                    .AuxTextAlign = ContentAlignment.MiddleLeft
                End If
            ElseIf textStyle = pnl_SimpleText.eTextStyle.topBottom Then
                Dim topLabelHeight As Integer
                Dim auxTextHeight As Integer
                topLabelHeight = GetTextHeight(label, UpdateInfoPanel(index), UpdateInfoPanel(index).Font)
                auxTextHeight = GetTextHeight(infoText, UpdateInfoPanel(index), UpdateInfoPanel(index).Font)
                .Height = auxTextHeight + topLabelHeight
                .TextAlign = ContentAlignment.TopLeft
                .AuxTextAlign = ContentAlignment.MiddleLeft
                .AuxSpacePercent = auxTextHeight / .Height * 100
            End If

            .Refresh()
        End With

    End Sub

    Public Sub Add_UpdateClassList(Title As String, qty As Integer, Optional downloadSize As Long = 0)  'The tag is used to stoe the download path
        ' if the collection doesnt exist - create it

        If IsNothing(but_UpdateClassList) Then but_UpdateClassList = New List(Of but_ListButton)

        If ClassList_Holder.Text = "" Then
            ClassList_Holder.Text = "Selected"
            ClassList_Holder.Refresh()
        End If

        but_UpdateClassList.Add(New but_ListButton)
        Dim butID As Integer = but_UpdateClassList.Count - 1

        With but_UpdateClassList(butID)
            NoOfClassListButs = butID
            .Parent = pnlClassListScroll
            .Height = butheight
            Set_ListButton_New(but_UpdateClassList(butID), but_ListButton.eStyle.Task)
            .Padding = New Padding(0, sn(2), sn(20), sn(2))
            .Style = but_ListButton.eStyle.Vars
            .Enabled = True
            .Visible = True
            .BringToFront()
            .Tag = Title
            .Item(0) = qty  'remember the qty of available updates
            .Item(1) = butID    ' remember the index of the class that is associated with this button
            .Left = sn(5)
            .Width = pnlClassListScroll.Width - .Left
            .TextAlign = ContentAlignment.MiddleCenter
            .AuxSpacePercent = 30
            .AuxTextMargin = New Padding(0, 0, sn(10), 0)
            .AuxTextAlign = ContentAlignment.MiddleCenter
            .HLColorClickSolid = Skin.Tools.HLColor
            .LinkLineDirection = ButtonDirection.Right
            .LinkLineWidth = sn(10)
            .LinkLineShow = False
            .HL_LineColor = .HLColorClickSolid
            .Text = Title
            .AuxFont = New Font("Arial Narrow", sn(8), FontStyle.Regular)
            If Title.ToUpper = "SOFTWARE" Or Title.ToUpper = "FIRMWARE" Then
                .AuxText = ""
            Else
                If downloadSize > 0 Then
                    If downloadSize < 1048576 Then .AuxText = $"{qty} Updates, {Math.Round(downloadSize / 1024)} KB" Else .AuxText = $"{qty} Updates, {Math.Round(downloadSize / 1048576, 2)} MB"
                Else
                    .AuxText = $"{qty} of {qty}"
                End If
            End If
            .AuthTask = Permissions.EnumPermission.Edit_UserAccounts
            AddHandler .ButCLick, AddressOf ButClassList_Click
            AddHandler .GestureMove, AddressOf ScrollGesture_ClassList
            AddHandler .GestureStop, AddressOf Scrollreleased_ClassList
            'set the location of the new button under the previous one
            If but_UpdateClassList.Count = 1 Then .Top = 0 Else .Top = but_UpdateClassList(butID - 1).Top + but_UpdateClassList(butID - 1).Height

            ' check to see of the list of buttons is now longer than the area it is displayed in - if yes we will need to scroll
            pnlClassListScroll.Height = .Top + .Height

            pnlClassListScroll.Update()
        End With
        Updating = False

    End Sub

    Private Sub Add_UpdateList(index As Integer)
        Dim buttonCount As Integer = 0
        Dim modShortName As Boolean = True
        Dim maxbutton As Integer

        If Update_Data(index)(0).ClassID = 5 Then
            maxbutton = 0
            modShortName = False
        Else
            maxbutton = Update_Data(index).Count - 1
        End If

        For item = 0 To maxbutton

            ' if the collection doesnt exist - create it
            If IsNothing(but_UpdateSelectList) Then but_UpdateSelectList = New List(Of but_ListButton)

            If item > but_UpdateSelectList.Count - 1 Then
                but_UpdateSelectList.Add(New but_ListButton)
                With but_UpdateSelectList(item)
                    NoOfListButs = item
                    .Parent = pnlListScroll
                    .Height = butheight
                    Set_ListButton_New(but_UpdateSelectList(item), but_ListButton.eStyle.Button)
                    .ColorFillSolid = Skin.Panels.PanelColor
                    .HLColorClickSolid = Skin.Green
                    .Padding = New Padding(0, sn(2), sn(10), sn(2))
                    .Width = .Height - (sn(4)) + sn(10)
                    .Enabled = True
                    .Visible = True
                    .BringToFront()
                    .Tag = item
                    .Left = sn(5)
                    .TextAlign = ContentAlignment.MiddleCenter
                    .AuxSpacePercent = 0
                    .AuxTextMargin = New Padding(0, 0, sn(10), 0)
                    .AuxTextAlign = ContentAlignment.MiddleRight
                    .LinkLineDirection = ButtonDirection.Right
                    .LinkLineWidth = sn(10)
                    .HL_LineColor = .HLColorClickSolid
                    .Font = New Font("Wingdings", sn(12), FontStyle.Regular)
                    .Text = "ü"


                    .AuthTask = Permissions.EnumPermission.Edit_UserAccounts
                    AddHandler .ButCLick, AddressOf ButListSelect_Click
                    AddHandler .GestureMove, AddressOf ScrollGesture_List
                    AddHandler .GestureStop, AddressOf Scrollreleased_List
                End With
            End If
            With but_UpdateSelectList(item)
                'set the location of the new button under the previous one
                If item = 0 Then .Top = 0 Else .Top = but_UpdateList(item - 1).Top + but_UpdateList(item - 1).Height
                pnlListScroll.Height = .Top + .Height
                buttonCount = item
                HighlightSelection(activeClassListBut.Item(1), item, Update_Data(index)(item).DoUpdate)
            End With

            Updating = False

            If IsNothing(but_UpdateList) Then but_UpdateList = New List(Of but_ListButton)
            If item > but_UpdateList.Count - 1 Then
                but_UpdateList.Add(New but_ListButton)
                With but_UpdateList(item)
                    NoOfListButs = item
                    .Parent = pnlListScroll
                    .Height = butheight
                    Set_ListButton_New(but_UpdateList(item), but_ListButton.eStyle.Task)
                    .ColorFillSolid = Skin.Panels.PanelColor
                    .HLColorClickSolid = Skin.List.Button
                    .Padding = New Padding(0, sn(2), sn(20), sn(2))
                    .Enabled = True
                    .Visible = True
                    .BringToFront()
                    .Left = but_UpdateSelectList(item).Left + but_UpdateSelectList(item).Width
                    .Width = pnlListScroll.Width - .Left
                    .TextAlign = ContentAlignment.MiddleCenter
                    .AuxSpacePercent = 30
                    .LinkLineDirection = ButtonDirection.Right
                    .LinkLineWidth = sn(10)
                    .HL_LineColor = .HLColorClickSolid
                    .AuxTextMargin = New Padding(0, 0, sn(10), 0)
                    .AuxTextAlign = ContentAlignment.TopCenter
                    .AuxFont = New Font("Arial", sn(6), FontStyle.Regular)
                    .AuxForeColor = Skin.LightGray
                    .AuthTask = Permissions.EnumPermission.Edit_UserAccounts
                    AddHandler .ButCLick, AddressOf ButList_Click
                    AddHandler .GestureMove, AddressOf ScrollGesture_List
                    AddHandler .GestureStop, AddressOf Scrollreleased_List
                End With
            End If
            With but_UpdateList(item)
                .HLState = False
                .LinkLineShow = False
                .Tag = Update_Data(index)(item).DownloadURL
                .Item(0) = item
                .Text = Update_Data(index)(item).Title
                If modShortName Then
                    .AuxText = Path.GetFileNameWithoutExtension(Update_Data(index)(item).DownloadURL)
                Else
                    .AuxText = ""
                End If

                If item = 0 Then .Top = 0 Else .Top = but_UpdateList(item - 1).Top + but_UpdateList(item - 1).Height
                pnlListScroll.Height = .Top + .Height
                buttonCount = item
            End With
            Updating = False
            HighlightSelection(activeClassListBut.Item(1), item, Update_Data(SelectedClassIndex)(item).DoUpdate)
        Next

        ' The Download menu is drawn in Selected mode only (All mode has downloaded them).
        If UpdateType = eUpdateType.Selected Then but_Menu(5).Enabled = DownloadSelected()

        If buttonCount < but_UpdateList.Count - 1 Then
            Dim DeleteCount As Integer = 0
            For deleteindex As Integer = buttonCount + 1 To but_UpdateList.Count - 1
                If Not IsNothing(but_UpdateList(deleteindex)) Then
                    DeleteCount += 1
                    but_UpdateList(deleteindex).Visible = False
                    but_UpdateList(deleteindex).Dispose()
                    but_UpdateList(deleteindex) = Nothing
                End If
            Next

            but_UpdateList.RemoveRange(buttonCount + 1, DeleteCount)
            but_UpdateSelectList.RemoveRange(buttonCount + 1, DeleteCount)

        End If

        pnlListScroll.Update()

    End Sub

    Public Sub ButClassList_Click(sender As but_ListButton, e As EventArgs)

        Details_Holder.Visible = False
        If Not sender.HLState Then
            If Not IsNothing(activeClassListBut) Then
                With activeClassListBut
                    .BorderShow = True
                    .HLState = False
                    .LinkLineShow = False
                End With
            End If
            sender.BorderShow = False
            sender.HLState = True
            sender.LinkLineShow = True
            List_Holder.Visible = True
            List_Holder.Update()
            activeClassListBut = sender

            ShowList(sender)
            SetArrows(ListTopbut, NoOfVisibleListButs, NoOfListButs, ListUpArrow, ListDwnArrow)
            pnlview_Class.Visible = False

        ElseIf sender.HLState Then
            sender.BorderShow = True
            sender.HLState = False
            sender.LinkLineShow = False
            List_Holder.Visible = False
            activeClassListBut = Nothing
            pnlview_Class.Visible = True
        End If

    End Sub

    Private Sub ShowList(sender As but_ListButton)
        ' Which class index is this
        SelectedClassIndex = [Enum].Parse(GetType(UpdateClasses), sender.Text)
        Add_UpdateList(SelectedClassIndex)

    End Sub

    Public Sub Back_Click(sender As but_IndentedRound, e As EventArgs) Implements Interfaces_VB.iFormDisplay_New.Back_Click

        'Exit editor without saving changes
        dialogMessage = ""
        Me.Close()
        Me.Dispose()

        Exit Sub

    End Sub

    Public Sub SelectAll_Class(ByVal sender As but_SimpleButton, e As EventArgs)
        Dim selector As Boolean = False

        ' Check if the button vars are using 'Select' or 'Deselect' usings tags on the main SelectAll button (viewlist - view list really - should only have two buttons in it at most)
        If CType(sender.Tag, String).ToLower = "select" Then
            selector = True
        Else
            selector = False
        End If

        Dim index As Integer = -1
        For classID = 0 To Update_Data.Count - 1
            If Update_Data(classID).Count > 0 Then
                index += 1
                For listitem = 0 To Update_Data(classID).Count - 1
                    ' set all the updatables to the selected mode
                    Update_Data(classID)(listitem).DoUpdate = selector
                Next
                ' update the selected count on the classList button
                but_UpdateClassList(index).AuxText = $"{SelectedCount(classID)} of {but_UpdateClassList(index).Item(0)}"
            End If
        Next

        ' if we have selected any updates to download - make the menu item download enabled...
        If UpdateType = eUpdateType.Selected Then but_Menu(5).Enabled = DownloadSelected()

    End Sub

    Public Sub SelectAll_List(ByVal sender As but_SimpleButton, e As EventArgs)
        Dim selector As Boolean = False

        ' Check if the button vars are using 'Select' or 'Deselect' usings tags on the main SelectAll button (viewlist - view list really - should only have two buttons in it at most)
        If CType(sender.Tag, String).ToLower = "select" Then
            selector = True
        Else
            selector = False
        End If
        Dim classbutton As Integer = activeClassListBut.Item(1)

        For listitem = 0 To Update_Data(SelectedClassIndex).Count - 1
            ' set all the updatables to the selected mode
            HighlightSelection(classbutton, listitem, selector)
        Next

        ' update the selected count on the classList button
        but_UpdateClassList(classbutton).AuxText = $"{SelectedCount(SelectedClassIndex)} of {but_UpdateClassList(classbutton).Item(0)}"

        ' if we have selected any updates to download - make the menu item download enabled...
        If UpdateType = eUpdateType.Selected Then but_Menu(5).Enabled = DownloadSelected()

    End Sub

    Public Sub ButListSelect_Click(ByVal sender As but_ListButton, e As EventArgs)
        Dim classbutton As Integer = activeClassListBut.Item(1)

        If Not sender.HLState Then
            HighlightSelection(classbutton, sender.Tag, True)
        ElseIf sender.HLState Then
            HighlightSelection(classbutton, sender.Tag, False)
        End If

        Update_Data(SelectedClassIndex)(sender.Tag).DoUpdate = sender.HLState
        ' if we have selected any updates to download - make the menu item download enabled...
        If UpdateType = eUpdateType.Selected Then but_Menu(5).Enabled = DownloadSelected()

    End Sub

    Private Sub HighlightSelection(classIndex As Integer, index As Integer, status As Boolean)
        Try
            If status Then
                ' set the select button as selected
                but_UpdateSelectList(index).BorderShow = False
                but_UpdateSelectList(index).HLState = True
                but_UpdateSelectList(index).LinkLineShow = True
                but_UpdateList(index).BorderFillBlend = New DaltaraControlClass({but_UpdateSelectList(index).HLColorClickSolid, but_UpdateSelectList(index).HLColorClickSolid}, {0.0F, 1.0F})
                but_UpdateList(index).BorderWidth = sn(2)
            ElseIf Not status Then
                but_UpdateSelectList(index).BorderShow = True
                but_UpdateSelectList(index).HLState = False
                but_UpdateSelectList(index).LinkLineShow = False
                but_UpdateList(index).BorderFillBlend = New DaltaraControlClass({Skin.List.Border, Skin.List.Border}, {0.0F, 1.0F})
                but_UpdateList(index).BorderWidth = sn(1)
            End If
            ' set the white list's highlight to the same as the select highlight...

            Update_Data(SelectedClassIndex)(CInt(but_UpdateSelectList(index).Tag)).DoUpdate = but_UpdateSelectList(index).HLState

            ' update the selected count on the classList button
            but_UpdateClassList(classIndex).AuxText = $"{SelectedCount(SelectedClassIndex)} of {but_UpdateClassList(classIndex).Item(0)}"
        Catch e As Exception

        End Try

    End Sub

    Private Function DownloadSelected() As Boolean

        For UClass = 0 To Update_Data.Count - 1
            ' cycle through the Update data of the current class 
            For UItem = 0 To Update_Data(UClass).Count - 1
                If Update_Data(UClass)(UItem).DoUpdate Then
                    Return True
                End If
            Next
        Next

        Return False

    End Function

    Private Function SelectedCount(Optional ClassID As Integer = -1) As Integer
        ' input a specific classID to get a count for a specific class only
        ' leave it out and it will count all updates
        Dim count = 0
        Dim classStart = ClassID
        Dim ClassEnd = ClassID

        If ClassID = -1 Then
            classStart = 0
            ClassEnd = Update_Data.Count - 1
        End If

        For UClass = classStart To ClassEnd
            ' cycle through the Update data of the current class 
            For UItem = 0 To Update_Data(UClass).Count - 1
                If Update_Data(UClass)(UItem).DoUpdate Then
                    count += 1
                End If
            Next
        Next

        Return count

    End Function

    Public Sub ButList_Click(sender As but_ListButton, e As EventArgs)

        If Not sender.HLState Then
            If Not IsNothing(activeListBut) Then
                With activeListBut
                    .BorderShow = True
                    .HLState = False
                    .LinkLineShow = False
                End With
            End If
            sender.BorderShow = True
            sender.HLState = True
            sender.LinkLineShow = True

            Details_Holder.Visible = True

            ShowDetails(sender)
            activeListBut = sender


        ElseIf sender.HLState Then
            sender.BorderShow = True
            sender.HLState = False
            sender.LinkLineShow = False
            Details_Holder.Visible = False
            activeListBut = Nothing
        End If

    End Sub

    Private Sub ShowDetails(ByVal sender As but_ListButton)

        Select Case SelectedClassIndex
            Case 0
                DisplayDetails_Racks(sender)
            Case 1
                DisplayDetails_Accessories(sender)
            Case 2
                DisplayDetails_Tools(sender)
            Case 3
                DisplayDetails_SubTools(sender)
            Case 4
                DisplayDetails_Tasks(sender)
            Case 5
                DisplayDetails_Software(sender)
            Case 6
                DisplayDetails_Firmware(sender)
            Case 7
                DisplayDetails_Workflows(sender)
        End Select

        pnlDetails.Refresh()

    End Sub

    Private Sub SetupGraphics(fileName As String, showoptions As Boolean)
        Dim BaseName As String = SysTools.GetSplit(1, fileName, "-", False)

        ' populate the graphics array used to display the correct graphics
        For x = 0 To 2
            If showoptions Then butView_Graphic(x).Enabled = False
            graphic(x) = String.Empty
        Next

        Dim filenames() As String = Directory.GetFiles(UpdatesFolder_Graphics)
        For Each graphicFile As String In filenames
            If graphicFile.Contains(BaseName) Then
                If graphicFile.ToUpper.Contains("_FRONT.") Then
                    graphic(GraphicView.Front) = graphicFile
                    If showoptions Then butView_Graphic(GraphicView.Front).Enabled = True
                ElseIf graphicFile.ToUpper.Contains("_TOP.") Then
                    graphic(GraphicView.Top) = graphicFile
                    If showoptions Then butView_Graphic(GraphicView.Top).Enabled = True
                ElseIf graphicFile.ToUpper.Contains("_MAT.") Then
                    graphic(GraphicView.Mat) = graphicFile
                    If showoptions Then butView_Graphic(GraphicView.Mat).Enabled = True
                ElseIf graphicFile.ToUpper.Contains("TOOL_") Then
                    graphic(GraphicView.FirstAvailable) = graphicFile
                End If
            End If
        Next

    End Sub


    Private Sub SetupGraphics_2(fileName As String, showoptions As Boolean)
        ' populate the graphics array used to display the correct graphics
        For x = 0 To 2
            If showoptions Then butView_Graphic(x).Enabled = False
            graphic(x) = String.Empty
        Next

        Dim filenames() As String = Directory.GetFiles(UpdatesFolder_Graphics)
        For Each graphicFile As String In filenames
            If graphicFile.Contains(fileName) Then
                If graphicFile.ToUpper.EndsWith(".BMPF") Or graphicFile.ToUpper.EndsWith(".BMP") Then
                    graphic(GraphicView.Front) = graphicFile
                    If showoptions Then butView_Graphic(GraphicView.Front).Enabled = True
                ElseIf graphicFile.ToUpper.EndsWith(".BMPT") Then
                    graphic(GraphicView.Top) = graphicFile
                    If showoptions Then butView_Graphic(GraphicView.Top).Enabled = True
                ElseIf graphicFile.ToUpper.EndsWith(".BMPM") Then
                    graphic(GraphicView.Mat) = graphicFile
                    If showoptions Then butView_Graphic(GraphicView.Mat).Enabled = True
                End If
            End If
        Next

    End Sub

    Public Sub ChangeView(ByVal sender As but_SimpleButton, e As EventArgs)
        Dim viewTag As String = CType(sender.Tag, String).ToLower

        Select Case viewTag
            Case "front"
                DisplayGraphic(GraphicView.Front)
            Case "top"
                DisplayGraphic(GraphicView.Top)
            Case "mat"
                DisplayGraphic(GraphicView.Mat)

        End Select
        pnlview_Graphic.Refresh()

    End Sub

    Private Sub SetBut_View(view As GraphicView)

        Select Case view
            Case GraphicView.Front
                butView_Graphic(GraphicView.Front).HLState = True
                butView_Graphic(GraphicView.Top).HLState = False
                butView_Graphic(GraphicView.Mat).HLState = False
                pnlview_Graphic.Visible = True
            Case GraphicView.Top
                butView_Graphic(GraphicView.Front).HLState = False
                butView_Graphic(GraphicView.Top).HLState = True
                butView_Graphic(GraphicView.Mat).HLState = False
                pnlview_Graphic.Visible = True
            Case GraphicView.Mat
                butView_Graphic(GraphicView.Front).HLState = False
                butView_Graphic(GraphicView.Top).HLState = False
                butView_Graphic(GraphicView.Mat).HLState = True
                pnlview_Graphic.Visible = True
            Case Else
                pnlview_Graphic.Visible = False
        End Select

        pnlview_Graphic.Refresh()

    End Sub

    Private Sub DisplayGraphic(Optional view As GraphicView = GraphicView.FirstAvailable)
        ' does the graphic exist - if not change the view to another image?

        If graphic(view) = String.Empty Or view = GraphicView.FirstAvailable Then
            For myview = 0 To 2
                If graphic(myview) > String.Empty Then
                    view = myview
                    Exit For
                End If
            Next
        End If

        If view = GraphicView.None Then
            graphic_holder.Visible = False
            Exit Sub
        End If

        If graphic(view) > String.Empty Then
            Dim newGraphic As Bitmap = GetBitmapfromFileName(graphic(view))
            newGraphic = SetBitmap(newGraphic, 1, 1)
            graphic_holder.BackgroundImage = SetBitmap(newGraphic, rackColorTransparent)
            graphic_holder.Visible = True
            SetBut_View(view)
        End If


    End Sub

    Private Sub DrawGraphicPanel(graphicLocation As Point, graphicSize As Size)
        Dim ypos As Integer = pnlDetails.Height - (UpdateInfoPanel(1).Top + UpdateInfoPanel(1).Height) - sn(20)
        Dim xpos As Integer = pnlDetails.Width - sn(20)
        graphic_holder.Left = graphicLocation.X
        graphic_holder.Width = graphicSize.Width
        graphic_holder.Height = graphicSize.Height
        graphic_holder.Top = graphicLocation.Y

    End Sub

    Private Sub DisplayDetails_Racks(ByVal sender As but_ListButton)

        Details_Holder.Visible = True
        Details_Holder.Refresh()

        DrawInfoPanels(0, pnl_SimpleText.eTextPos.none, "Rack Description: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Title, pnl_SimpleText.eTextStyle.topBottom)
        DrawInfoPanels(1, pnl_SimpleText.eTextPos.none, "Rack Details: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Detail, pnl_SimpleText.eTextStyle.topBottom)

        ' Display three Graphic buttons
        Dim graphicX As Integer = sn(10)
        Dim graphicY As Integer = UpdateInfoPanel(1).Top + UpdateInfoPanel(1).Height + sn(10)
        Dim graphicHeight As Integer = pnlview_Graphic.Top - graphicY - sn(10)
        Dim graphicWidth As Integer = pnlDetails.Width - sn(20)

        pnlview_Graphic.Visible = True
        SetupGraphics(Path.GetFileNameWithoutExtension(sender.Tag), True)
        DrawGraphicPanel(New Point(graphicX, graphicY), New Size(graphicWidth, graphicHeight))
        DisplayGraphic(GraphicView.Mat)

    End Sub

    Private Sub DisplayDetails_Accessories(ByVal sender As but_ListButton)

    End Sub

    Private Sub DisplayDetails_Tools(ByVal sender As but_ListButton)

        Details_Holder.Visible = True
        Details_Holder.Refresh()
        DrawInfoPanels(0, pnl_SimpleText.eTextPos.none, "Tool Description: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Title, pnl_SimpleText.eTextStyle.topBottom)
        DrawInfoPanels(1, pnl_SimpleText.eTextPos.none, "Tool Details: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Detail, pnl_SimpleText.eTextStyle.topBottom, pnlDetails.Width * 0.8 - sn(30))


        ' setup the position and size variables
        Dim graphicWidth As Integer = pnlDetails.Width * 0.2 '   make sure these two numbers add together to 1. 
        Dim graphicX As Integer = pnlDetails.Width - graphicWidth - sn(10)
        Dim graphicY As Integer = UpdateInfoPanel(0).Top + UpdateInfoPanel(0).Height + sn(5)
        Dim graphicHeight As Integer = pnlDetails.Height - graphicY - sn(10)


        ' this takes the filename / path and detaisl and uses the graphic folder to find the appropriate graphics for the file
        ' this then stores the files for each view into the graphic() fixed array 
        SetupGraphics(Path.GetFileNameWithoutExtension(sender.Tag), True)
        ' then draw the panel for the graphic ready....
        DrawGraphicPanel(New Point(graphicX, graphicY), New Size(graphicWidth, graphicHeight))
        ' .visible should be set in the DisplayGraphic routine (and show/hide the buttons as well...
        ' then call the DisplayGraphic routine to show the default graphic, if no parameters are added to call then it defaults to default/available

        DisplayGraphic(GraphicView.FirstAvailable)


    End Sub

    Private Sub DisplayDetails_SubTools(ByVal sender As but_ListButton)

        Details_Holder.Visible = True
        Details_Holder.Refresh()
        DrawInfoPanels(0, pnl_SimpleText.eTextPos.none, "Disposable Tool Description: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Title, pnl_SimpleText.eTextStyle.topBottom)
        DrawInfoPanels(1, pnl_SimpleText.eTextPos.none, "Disposable Tool Details: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Detail, pnl_SimpleText.eTextStyle.topBottom, pnlDetails.Width * 0.8 - sn(30))


        ' setup the position and size variables
        Dim graphicWidth As Integer = pnlDetails.Width * 0.2 '   make sure these two numbers add together to 1. 
        Dim graphicX As Integer = pnlDetails.Width - graphicWidth - sn(10)
        Dim graphicY As Integer = UpdateInfoPanel(0).Top + UpdateInfoPanel(0).Height + sn(5)
        Dim graphicHeight As Integer = pnlDetails.Height - graphicY - sn(10)
        pnlview_Graphic.Visible = False

        ' this takes the filename / path and detaisl and uses the graphic folder to find the appropriate graphics for the file
        ' this then stores the files for each view into the graphic() fixed array 
        SetupGraphics(Path.GetFileNameWithoutExtension(sender.Tag), True)
        ' then draw the panel for the graphic ready....
        DrawGraphicPanel(New Point(graphicX, graphicY), New Size(graphicWidth, graphicHeight))
        ' .visible should be set in the DisplayGraphic routine (and show/hide the buttons as well...
        ' then call the DisplayGraphic routine to show the default graphic, if no parameters are added to call then it defaults to default/available

        DisplayGraphic(GraphicView.FirstAvailable)


    End Sub

    Private Sub DisplayDetails_Tasks(ByVal sender As but_ListButton)

        pnlview_Graphic.Visible = False
        graphic_holder.Visible = False

        Details_Holder.Visible = True
        Details_Holder.Refresh()
        DrawInfoPanels(0, pnl_SimpleText.eTextPos.none, "Task name: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Title, pnl_SimpleText.eTextStyle.topBottom)
        DrawInfoPanels(1, pnl_SimpleText.eTextPos.none, "Task Description: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Detail, pnl_SimpleText.eTextStyle.topBottom)

    End Sub

    Private Sub DisplayDetails_Software(ByVal sender As but_ListButton)

        pnlview_Graphic.Visible = False
        graphic_holder.Visible = False
        Details_Holder.Visible = True
        Details_Holder.Refresh()
        DrawInfoPanels(0, pnl_SimpleText.eTextPos.none, "Version Number : ", Update_Data(SelectedClassIndex)(sender.Item(0)).Title, pnl_SimpleText.eTextStyle.topBottom)

        DrawInfoPanels(1, pnl_SimpleText.eTextPos.none, "Software Updates: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Detail, pnl_SimpleText.eTextStyle.topBottom)
    End Sub

    Private Sub DisplayDetails_Firmware(ByVal sender As but_ListButton)

        pnlview_Graphic.Visible = False
        graphic_holder.Visible = False
        Details_Holder.Visible = True
        Details_Holder.Refresh()

        DrawInfoPanels(0, pnl_SimpleText.eTextPos.none, "Firmware Version: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Title, pnl_SimpleText.eTextStyle.topBottom)

        DrawInfoPanels(1, pnl_SimpleText.eTextPos.none, "Firmware Updates: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Detail, pnl_SimpleText.eTextStyle.topBottom)

    End Sub


    Private Sub DisplayDetails_Help(ByVal sender As but_ListButton)

        pnlview_Graphic.Visible = False
        graphic_holder.Visible = False
        Details_Holder.Visible = True
        Details_Holder.Refresh()

        DrawInfoPanels(0, pnl_SimpleText.eTextPos.none, "Help subject: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Title, pnl_SimpleText.eTextStyle.topBottom)
        DrawInfoPanels(1, pnl_SimpleText.eTextPos.none, "Details: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Detail, pnl_SimpleText.eTextStyle.topBottom)

    End Sub

    Private Sub DisplayDetails_Instructions(ByVal sender As but_ListButton)

        pnlview_Graphic.Visible = False
        graphic_holder.Visible = False
        Details_Holder.Visible = True
        Details_Holder.Refresh()

        DrawInfoPanels(0, pnl_SimpleText.eTextPos.none, "Instruction Description: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Title, pnl_SimpleText.eTextStyle.topBottom)
        DrawInfoPanels(1, pnl_SimpleText.eTextPos.none, "Instruction Details: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Detail, pnl_SimpleText.eTextStyle.topBottom)

    End Sub

    Private Sub DisplayDetails_Settings(ByVal sender As but_ListButton)

        pnlview_Graphic.Visible = False
        graphic_holder.Visible = False
        Details_Holder.Visible = True
        Details_Holder.Refresh()

        DrawInfoPanels(0, pnl_SimpleText.eTextPos.none, "Settings Description: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Title, pnl_SimpleText.eTextStyle.topBottom)
        DrawInfoPanels(1, pnl_SimpleText.eTextPos.none, "Settings Details: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Detail, pnl_SimpleText.eTextStyle.topBottom)

    End Sub

    Private Sub DisplayDetails_Workflows(ByVal sender As but_ListButton)

        pnlview_Graphic.Visible = False
        graphic_holder.Visible = False
        Details_Holder.Visible = True
        Details_Holder.Refresh()


        DrawInfoPanels(0, pnl_SimpleText.eTextPos.none, "Workflow Method Description: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Title, pnl_SimpleText.eTextStyle.topBottom)
        DrawInfoPanels(1, pnl_SimpleText.eTextPos.none, "Details: ", Update_Data(SelectedClassIndex)(sender.Item(0)).Detail, pnl_SimpleText.eTextStyle.topBottom)

    End Sub

    Private Sub ScrollGesture_ClassList(sender As but_ListButton, XVal As Single, YVal As Single)

        DoScrollGesture(sender, NoOfClassListButs, NoOfVisibleClassListButs, pnlClassListScroll, pnlClassList, ClassListUpArrow, ClassListDwnArrow, YVal)

    End Sub

    Private Sub Scrollreleased_ClassList(sender As Object, e As MouseEventArgs)
        ClassListTopbut = DoScrollReleasedList(but_UpdateClassList, pnlClassListScroll, NoOfClassListButs)
    End Sub

    Private Sub DWN_ClassListArrow_Click(sender As but_IndentedRound, e As EventArgs)
        DWN_Arrow(but_UpdateClassList, pnlClassListScroll, ClassListTopbut, NoOfClassListButs, NoOfVisibleClassListButs)
        SetArrows(ListTopbut, NoOfVisibleListButs, NoOfListButs, ClassListUpArrow, ClassListDwnArrow)
    End Sub


    Private Sub UP_ClassListArrow_Click(sender As but_IndentedRound, e As EventArgs)
        UP_Arrow(but_UpdateClassList, pnlClassListScroll, ClassListTopbut, NoOfClassListButs, NoOfVisibleClassListButs)
        SetArrows(ListTopbut, NoOfVisibleListButs, NoOfListButs, ClassListUpArrow, ClassListDwnArrow)
    End Sub

    Private Sub ScrollGesture_List(sender As but_ListButton, XVal As Single, YVal As Single)

        DoScrollGesture(sender, NoOfListButs, NoOfVisibleListButs, pnlListScroll, pnlList, ListUpArrow, ListDwnArrow, YVal)

    End Sub

    Private Sub Scrollreleased_List(sender As Object, e As MouseEventArgs)

        ListTopbut = DoScrollReleasedList(but_UpdateList, pnlListScroll, NoOfListButs)
    End Sub

    Private Sub DWN_ListArrow_Click(sender As but_IndentedRound, e As EventArgs)
        DWN_Arrow(but_UpdateList, pnlListScroll, ListTopbut, NoOfListButs, NoOfVisibleListButs)
        SetArrows(ListTopbut, NoOfVisibleListButs, NoOfListButs, ListUpArrow, ListDwnArrow)
    End Sub


    Private Sub UP_ListArrow_Click(sender As but_IndentedRound, e As EventArgs)
        UP_Arrow(but_UpdateList, pnlListScroll, ListTopbut, NoOfListButs, NoOfVisibleListButs)
        SetArrows(ListTopbut, NoOfVisibleListButs, NoOfListButs, ListUpArrow, ListDwnArrow)
    End Sub

    Public Function DoScrollReleasedList(ByRef Buts As List(Of but_ListButton), ByRef scrollpanel As pnl_SimplePanel, buttonCount As Integer) As Integer

        For item = 0 To buttonCount
            If Buts(item).Top + Buts(item).Height / 2 > -1 * scrollpanel.Top Then
                ' re-zero the vertical link

                DoGestureStop_V(scrollpanel, Buts(item).Top)
                scrollpanel.Update()
                Return item
            End If
        Next

        Return 0


    End Function

    Private Sub DWN_Arrow(ByRef Buts As List(Of but_ListButton), ByRef scrollPanel As pnl_SimplePanel, ByRef TopBut As Integer, buttonCount As Integer, visibleButs As Integer)
        ' check the top of the rackList - if it is not already the lastRackListRow and the last button isnt displayed - reduce by one.
        If TopBut + 1 < buttonCount Then
            TopBut += 1
            scrollPanel.Top = -1 * Buts(TopBut).Top
            scrollPanel.Update()
        End If

    End Sub

    Private Sub UP_Arrow(ByRef Buts As List(Of but_ListButton), ByRef scrollPanel As pnl_SimplePanel, ByRef TopBut As Integer, buttonCount As Integer, visibleButs As Integer)

        ' check the rackList butttonTop - if it is > 0, and not the 1st row, reduce the top button by 1.
        If TopBut - 1 >= 0 Then
            TopBut -= 1
            scrollPanel.Top = -1 * Buts(TopBut).Top
            scrollPanel.Update()
        End If


    End Sub

    Private Sub SetArrows(topbut As Integer, NoOfVisibleButs As Integer, Totalbuts As Integer, uparrow As but_IndentedRound, dwnarrow As but_IndentedRound)

        If topbut > 0 Then
            uparrow.Enabled = True
        Else
            uparrow.Enabled = False
        End If

        If topbut + NoOfVisibleButs - 1 < Totalbuts Then
            dwnarrow.Enabled = True
        Else
            dwnarrow.Enabled = False
        End If


    End Sub

End Class
