Imports System.Net
Imports System.Security.Cryptography
Imports daltaRa.FirmwareInstaller_GUI

''' <summary>
''' Download mode as Main.DoUpdates_Check runs it (Update_Module.DownloadFiles_JSON for one update
''' class), against the update-server stand-in serving a folder of lists and files.
''' </summary>
Public Class UpdatesManagerTests
    Implements IDisposable

    Private ReadOnly site As String = Path.Combine(Path.GetTempPath(), "updates-" & Guid.NewGuid().ToString("N"))
    ' A class name of its own, so that the installed lists of other runs stay apart.
    Private ReadOnly resource As String = "testclasses" & Guid.NewGuid().ToString("N")
    Private ReadOnly port As Integer = StandIns.FreePort()
    Private ReadOnly server As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(site, "s"))
        Directory.CreateDirectory(Path.Combine(site, "files"))
        server = StandIns.Start("UpdateServer.exe", $"""{site}"" {port}")
        Global.daltaRa.FirmwareInstaller_GUI.My.MySettings.Default("UpdateServer") = $"http://127.0.0.1:{port}/"
        ServicePointManager.DefaultConnectionLimit = 32     ' as the program's App.config
        ' The panels Main.DrawUpdatesPanels makes, which the download reports to.
        Main.DownloadDetails_Holder = New pnl_SimplePanel
        Main.pnlDownloadDetails = New pnl_SimplePanel
        Main.progressBar_Holder = New pnl_SimplePanel
        Main.progressBar = New pnl_SimplePanel
        Directory.CreateDirectory(UpdatesFolder_Installed)
        File.WriteAllLines(InstalledList, {"Tool-Installed"})
    End Sub

    Private ReadOnly Property InstalledList As String
        Get
            Return Path.Combine(UpdatesFolder_Installed, resource & ".txt")
        End Get
    End Property

    Private Function Serve(fileName As String, content As String) As String
        File.WriteAllText(Path.Combine(site, "files", fileName), content)
        Return $"http://127.0.0.1:{port}/files/{fileName}"
    End Function

    Private Shared Function HashOf(content As String) As String
        Return BitConverter.ToString(SHA256.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(content))).Replace("-", "")
    End Function

    Private Shared Function Entry(title As String, detail As String, archived As Boolean, ParamArray files As String()) As String
        Return $"{{""title"":""{title}"",""detail"":""{detail}"",""archived"":{archived.ToString().ToLower()},""files"":[{String.Join(",", files)}]}}"
    End Function

    Private Shared Function FileEntry(fileName As String, url As String, hash As String) As String
        Return $"{{""fileName"":""{fileName}"",""downloadUrl"":""{url}"",""hash"":""{hash}""}}"
    End Function

    Private Sub List(ParamArray entries As String())
        File.WriteAllText(Path.Combine(site, "s", resource), "[" & String.Join(",", entries) & "]" & vbLf)
    End Sub

    ''' <summary>The folder All mode downloads tool classes to: the one Install takes them from.</summary>
    Private ReadOnly Property ToolClassesFolder As String
        Get
            Return Path.Combine(UpdatesFolder_Available, "ToolClasses")
        End Get
    End Property

    <Fact>
    Public Sub DownloadAll_KeepsTheFileWhoseHashMatchesInTheFolderInstallTakesAndListsItAlone()
        Dim good As String = Serve("Tool-Good.tcls", "[TOOLCLASS]" & vbLf & "ID=7" & vbLf)
        Dim corrupt As String = Serve("Tool-Corrupt.tcls", "[TOOLCLASS]" & vbLf & "ID=8" & vbLf)
        List(Entry("Tools", "Two tools", False,
                   FileEntry("Tool-Good.tcls", good, HashOf("[TOOLCLASS]" & vbLf & "ID=7" & vbLf)),
                   FileEntry("Tool-Corrupt.tcls", corrupt, HashOf("something else"))))
        Update_Module.UpdateType = Update_Module.eUpdateType.All

        Dim result As DownloadDetails = DownloadFiles_JSON(resource, UpdatesFolder_Available, 2)

        Assert.Equal(1, result.Count)
        Assert.Equal("[TOOLCLASS]" & vbLf & "ID=7" & vbLf, File.ReadAllText(Path.Combine(ToolClassesFolder, "Tool-Good.tcls")))
        ' The corrupt one is not kept, so the next download fetches it again.
        Assert.False(File.Exists(Path.Combine(ToolClassesFolder, "Tool-Corrupt.tcls")))
        ' The class list shows what was downloaded.
        Assert.Equal(good, Assert.Single(UpdateReadData).DownloadURL)
    End Sub

    <Fact>
    Public Sub DownloadAll_KeepsNoGraphicsFileWhoseHashFails()
        List(Entry("Tools", "A tool picture", False, FileEntry("Tool-Picture.bmp", Serve("Tool-Picture.bmp", "picture"), HashOf("something else"))))
        Update_Module.UpdateType = Update_Module.eUpdateType.All
        Using answer As New Windows.Forms.Timer With {.Interval = 500}
            AddHandler answer.Tick, Sub() Windows.Forms.Application.OpenForms.OfType(Of FrmDialog)().FirstOrDefault(Function(f) f.Modal)?.Close()
            answer.Start()
            DownloadFiles_JSON(resource, UpdatesFolder_Available, 2)
        End Using

        Assert.False(File.Exists(Path.Combine(UpdatesFolder_Graphics, "Tool-Picture.bmp")))
    End Sub

    <Fact>
    Public Sub DownloadSelected_ListsTheUpdatesNeitherArchivedNorInstalledWithoutDownloading()
        List(Entry("Old", "Archived", True, FileEntry("Tool-Old.tcls", Serve("Tool-Old.tcls", "old"), HashOf("old"))),
             Entry("Installed", "Installed", False, FileEntry("Tool-Installed.tcls", Serve("Tool-Installed.tcls", "in"), HashOf("in"))),
             Entry("New tool", "[//Tools//]A new tool", False, FileEntry("Tool-New.tcls", Serve("Tool-New.tcls", "new"), HashOf("new"))))
        Update_Module.UpdateType = Update_Module.eUpdateType.Selected

        Dim result As DownloadDetails = DownloadFiles_JSON(resource, UpdatesFolder_Available, 2)

        Assert.Equal(1, result.Count)
        Dim update As UpdateData = Assert.Single(UpdateReadData)
        Assert.Equal({"New tool", "A new tool", "Tools", HashOf("new"), $"http://127.0.0.1:{port}/files/Tool-New.tcls"},
                     {update.Title, update.Detail, update.InstallDir, update.HashString, update.DownloadURL})
        Assert.False(File.Exists(Path.Combine(ToolClassesFolder, "Tool-New.tcls")))
    End Sub

    <Fact>
    Public Sub DownloadAll_TellsOfADownloadThatFails()
        ' Listed, but the server has no such file.
        List(Entry("Tools", "A tool", False, FileEntry("Tool-Missing.tcls", $"http://127.0.0.1:{port}/files/Tool-Missing.tcls", HashOf("missing"))))
        Update_Module.UpdateType = Update_Module.eUpdateType.All
        Dim told As String = Nothing
        Using answer As New Windows.Forms.Timer With {.Interval = 500}
            AddHandler answer.Tick, Sub()
                                        Dim dialog As FrmDialog = Windows.Forms.Application.OpenForms.OfType(Of FrmDialog)().FirstOrDefault(Function(f) f.Modal)
                                        If dialog Is Nothing Then Return
                                        told = String.Join(vbLf, dialog.Controls.OfType(Of pnl_SimplePanel)().Select(Function(p) p.Text))
                                        dialog.Close()
                                    End Sub
            answer.Start()
            DownloadFiles_JSON(resource, UpdatesFolder_Available, 2)
        End Using

        Assert.Contains(resource, told)
    End Sub

    <Fact>
    Public Sub DownloadAll_TellsOfNoErrorWhenEveryUpdateIsInstalled()
        List(Entry("Installed", "Installed", False, FileEntry("Tool-Installed.tcls", Serve("Tool-Installed.tcls", "in"), HashOf("in"))))
        Update_Module.UpdateType = Update_Module.eUpdateType.All
        Dim told As String = Nothing
        Using answer As New Windows.Forms.Timer With {.Interval = 500}
            AddHandler answer.Tick, Sub()
                                        Dim dialog As FrmDialog = Windows.Forms.Application.OpenForms.OfType(Of FrmDialog)().FirstOrDefault(Function(f) f.Modal)
                                        If dialog Is Nothing Then Return
                                        told = String.Join(vbLf, dialog.Controls.OfType(Of pnl_SimplePanel)().Select(Function(p) p.Text))
                                        dialog.Close()
                                    End Sub
            answer.Start()
            Assert.Equal(0, DownloadFiles_JSON(resource, UpdatesFolder_Available, 2).Count)
        End Using

        Assert.Null(told)
    End Sub

    <Fact>
    Public Sub DownloadSelected_LeavesTheInstalledListFreeToWrite()
        List(Entry("New tool", "A new tool", False, FileEntry("Tool-New.tcls", Serve("Tool-New.tcls", "new"), HashOf("new"))))
        Update_Module.UpdateType = Update_Module.eUpdateType.Selected

        DownloadFiles_JSON(resource, UpdatesFolder_Available, 2)

        ' Opening it alone, as the list's writer does, finds no reader still holding it.
        Using New FileStream(InstalledList, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    <Fact>
    Public Sub ReadFile_FindsAToolClassPropertyAfterACommentAndABlankLine()
        Dim toolClass As String = Path.Combine(site, "Tool-1000ul.tcls")
        File.WriteAllText(toolClass, "[TOOLCLASS]" & vbLf & "; 1000 ul syringe" & vbLf & vbLf & "CLASS=1000" & vbLf & "*END" & vbLf)

        Assert.Equal("1000", Read_file(toolClass, "CLASS"))
    End Sub

    <Fact>
    Public Sub ReadFile_LeavesTheRackClassFileFreeToWrite()
        Dim rackClass As String = Path.Combine(site, "Rack-96Well.rcls")
        File.WriteAllText(rackClass, "[RACKCLASS]" & vbLf & "CLASS=0096" & vbLf & "*END" & vbLf)
        Read_file(rackClass, "CLASS")

        ' Opening it alone, as a program that writes it does, finds no reader still holding it.
        Using New FileStream(rackClass, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    ''' <summary>
    ''' A round button made already taller than wide, as the designer makes one again, shows its
    ''' caption as one that grew from a square does.
    ''' </summary>
    <Fact>
    Public Sub IndentedRoundButton_ShowsTheCaptionOfAButtonAlreadyTallerThanWide()
        Dim grown As New but_IndentedRound With {.Style = but_IndentedRound.eStyle.Round, .Size = New Drawing.Size(60, 60), .AuxText = "Exit"}
        Look(grown)

        Assert.Equal(Look(grown), Look(New but_IndentedRound With {.Style = but_IndentedRound.eStyle.Round, .Size = grown.Size, .AuxText = "Exit"}))
    End Sub

    <Fact>
    Public Sub IndentedRoundButton_PaintsItsGradientAgainOnceEnabledAfterBeingDisabled()
        Dim button As New but_IndentedRound With {.FillType = but_IndentedRound.eFillType.GradientLinear}
        Dim enabled = Look(button)
        button.Enabled = False
        Look(button)
        button.Enabled = True

        Assert.Equal(enabled, Look(button))
    End Sub

    ''' <summary>The pixels of the button as it paints itself, row by row.</summary>
    Private Shared Function Look(button As but_IndentedRound) As Drawing.Color()
        Using shot As New Drawing.Bitmap(button.Width, button.Height)
            button.DrawToBitmap(shot, New Drawing.Rectangle(0, 0, button.Width, button.Height))
            Return Enumerable.Range(0, shot.Width * shot.Height).Select(Function(i) shot.GetPixel(i Mod shot.Width, i \ shot.Width)).ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StandIns.Finish(server)
        File.Delete(InstalledList)
        File.Delete(Path.Combine(ToolClassesFolder, "Tool-Good.tcls"))
        File.Delete(Path.Combine(ToolClassesFolder, "Tool-Corrupt.tcls"))
        File.Delete(Path.Combine(UpdatesFolder_Graphics, "Tool-Picture.bmp"))
        If Directory.Exists(ToolClassesFolder) AndAlso Not Directory.EnumerateFileSystemEntries(ToolClassesFolder).Any() Then Directory.Delete(ToolClassesFolder)
        Directory.Delete(site, True)
    End Sub
End Class
