Imports System.Windows.Forms
Imports daltaRa.BusinessLayer.Backup
Imports daltaRa.Common
Imports daltaRa.Data

''' <summary>
''' System > Service > Backup and Restore (012's BackupForm on 004's BackupService), on the data
''' folder of a program started as StartTests starts it, with the installer's files laid down in
''' &lt;drive&gt;/daltaRa/Current as stubs/Installer lays them, less the restore tool.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class BackupTests
    Implements IClassFixture(Of StartFixture)

    Public Sub New(fixture As StartFixture)
    End Sub

    <Fact>
    Public Sub ABackupTheProgramMakesRestoresUpToTheStartOfTheRestoreTool()
        ' Logged in as Admin, whose level holds the backup and restore permissions.
        Dim admin = SysData.UofW.UserRepository.GetSingle("Admin")
        ActiveSession.User.Username = admin.Username
        ActiveSession.User.LoginTime = DateTime.Now
        Authority.LoadPermissions(admin.AccessLevelID)
        ' The program's version, as Main sets it at the start.
        Dim version As String = GetType(daltaRa.LogIn).Assembly.GetName().Version.ToString()
        AppGlobals.softwareVersionNumber = version
        Dim current As String = Path.Combine(daltaRaSpecialFolders.BaseRootFolder, "Current")
        Dim installed As New Dictionary(Of String, String) From {{"MsiVersion.txt", version}, {"Setup.msi", "msi"}, {"setup.exe", "exe"}}
        Dim kept = installed.Keys.Where(Function(f) File.Exists(Path.Combine(current, f))).ToDictionary(Function(f) f, Function(f) File.ReadAllBytes(Path.Combine(current, f)))
        Dim folder As String = Path.Combine(Path.GetTempPath(), "backups-" & Guid.NewGuid().ToString("N"))
        Dim messages As New List(Of String)
        Try
            Directory.CreateDirectory(current)
            For Each file_ In installed
                File.WriteAllText(Path.Combine(current, file_.Key), file_.Value)
            Next
            Directory.CreateDirectory(folder)
            ' The last question before the restore tool starts is answered Cancel.
            BackupService.ShowMessage =
                Function(message, buttons)
                    messages.Add(message)
                    If message.StartsWith("The daltaRa Software will now close") Then Return "Cancel"
                    If buttons = "Yes|No" Then Return "No"
                    Return If(buttons.Contains("Continue"), "Continue", buttons.Split("|"c).First())
                End Function

            Using host As New Form, page As New PresentationLayer.Views.BackupForm(False, False)
                page.Parent = host
                host.Show()
                page.Show()
                Dim backup As String = Path.Combine(folder, "mine.ebackup")
                AnswerFileDialogs({backup}, Sub() CType(page.Controls.Find("backupBtn", True).Single(), Button).PerformClick())
                Assert.True(File.Exists(backup), String.Join(vbLf, messages))

                messages.Clear()
                AnswerFileDialogs({backup, Path.Combine(folder, "before-restore.ebackup")}, Sub() CType(page.Controls.Find("restoreBtn", True).Single(), Button).PerformClick())
            End Using

            Assert.StartsWith("You are about to Restore daltaRa Version: " & version & Environment.NewLine, messages.First())
            Assert.True(File.Exists(Path.Combine(folder, "before-restore.ebackup")), String.Join(vbLf, messages))
            Assert.StartsWith("The daltaRa Software will now close to restore the backup", messages.Last())
            Assert.False(Directory.Exists(Path.Combine(folder, "mine_UNZIPPED")))
        Finally
            BackupService.ShowMessage = Nothing
            For Each file_ In installed.Keys
                If kept.ContainsKey(file_) Then File.WriteAllBytes(Path.Combine(current, file_), kept(file_)) Else File.Delete(Path.Combine(current, file_))
            Next
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Answers the file dialogs that open while the action runs (Mono's own dialog form, which
    ''' CommonDialog holds), in turn, with the given file names; one more is cancelled.
    ''' </summary>
    Private Shared Sub AnswerFileDialogs(fileNames As IEnumerable(Of String), action As Action)
        Dim answers As New Queue(Of String)(fileNames)
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.GetType().DeclaringType Is GetType(CommonDialog)).ToList()
                        Dim buttons = FindAll(dialog).OfType(Of Button)().ToList()
                        If answers.Count = 0 Then
                            buttons.First(Function(b) b.Text = "Cancel").PerformClick()
                            Continue For
                        End If
                        FindAll(dialog).OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = answers.Dequeue()
                        buttons.First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
                    Next
                End Sub
            timer.Start()
            action()
        End Using
    End Sub
End Class
