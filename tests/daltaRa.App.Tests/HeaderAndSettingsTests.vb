Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database

''' <summary>
''' The header's jobs: user accounts made in System > Administration (Editor_Users) and
''' the log-in that takes them, the settings of Options > Settings (Editor_Settings), and what an
''' access level without a permission is shown.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class HeaderAndSettingsTests
    Implements IClassFixture(Of StartFixture)

    Private ReadOnly fixture As StartFixture

    Public Sub New(fixture As StartFixture)
        Me.fixture = fixture
    End Sub

    ''' <summary>
    ''' An account made with Create New User Account and Save logs in with its temporary password
    ''' and a new one; once deactivated and saved, the same log-in is refused.
    ''' </summary>
    <Fact>
    Public Sub ANewAccountLogsInAndADeactivatedOneIsRefused()
        Dim editor As New daltaRa.Editor_Users()
        editor.LoadForm(New Form())
        Using New DialogCloser()
            editor.ButFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "Create New User Account"}, EventArgs.Empty)
            ' What the keyboard entries of the account panel set.
            Dim account As DbUser = CType(GetField(editor, "mSelectedUser"), DbUser)
            account.FullName = "Jane Doe"
            account.Username = "jdoe"
            account.TemporaryPassword = "temp1234"
            editor.ButFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "Save"}, EventArgs.Empty)
        End Using
        Assert.Equal(CInt(DbUser.EnumStatus.Created), SysData.UofW.UserRepository.GetSingle("jdoe").Status)

        ActiveSession.LogOut()
        Assert.True(LogInAs("jdoe", "temp1234", "Jdoe12345", True))
        Assert.Equal("jdoe", ActiveSession.User.Username)
        ActiveSession.LogOut()

        ' Deactivate the account as the editor's account panel does, and save it.
        Dim users As New daltaRa.Editor_Users()
        users.LoadForm(New Form())
        users.ButList_Click(users.UserList.Single(Function(b) b.AuxText = "jdoe"), EventArgs.Empty)
        Using New DialogCloser()
            Invoke(users, "ButReset_Click", New daltaRa.but_ListButton With {.Text = "Deactivate"}, EventArgs.Empty)
            users.ButFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "Save"}, EventArgs.Empty)
        End Using
        Assert.Equal(CInt(DbUser.EnumStatus.Deactivated), SysData.UofW.UserRepository.GetSingle("jdoe").Status)

        Assert.False(LogInAs("jdoe", "Jdoe12345", "", False))
        Assert.NotEqual("jdoe", ActiveSession.User.Username)
    End Sub

    ''' <summary>
    ''' Options > Settings: a Yes of a setting's row is saved, and a fresh read of the database
    ''' has it.
    ''' </summary>
    <Fact>
    Public Sub ASettingChangedInTheSettingsEditorIsSaved()
        Assert.False(SysData.UofW.Settings.GetSingle("EnableGetTubeHeights").BoolValue)
        Authority.LoadPermissions(2)
        Dim settings As New daltaRa.Editor_Settings()
        settings.Loadform_panel(Nothing, EnumPermission.Edit_Settings)

        Dim row As daltaRa.but_ListButton = SettingsRows().Single(Function(b) CStr(b.Tag) = "EnableGetTubeHeights")
        Dim yes As daltaRa.but_SimpleButton = row.Controls.OfType(Of daltaRa.but_SimpleButton)().Single(Function(b) b.Text = "Yes")
        settings.ButFunc_Click(yes, EventArgs.Empty)

        Using uofw As New DbUnitOfWork(SysData.Database())
            Assert.True(uofw.Settings.GetSingle("EnableGetTubeHeights").BoolValue)
        End Using
    End Sub

    ''' <summary>
    ''' The settings list leaves out the user account and 21 CFR Part 11 settings for an access
    ''' level without Edit_UserAccounts (the seed's Operator), but not the categories after them,
    ''' and shows them to one with it.
    ''' </summary>
    <Fact>
    Public Sub AnAccessLevelWithoutThePermissionIsNotShownTheEntriesItGuards()
        ' A user logged in (the log-in sets its time; no permission holds before).
        ActiveSession.User.LoginTime = DateTime.Now
        Authority.LoadPermissions(1)
        Assert.False(Authority.IsAuthorised(EnumPermission.EditUserAccounts))
        Dim operatorSettings As New daltaRa.Editor_Settings()
        operatorSettings.Loadform_panel(Nothing, EnumPermission.Edit_Settings)
        Assert.DoesNotContain(SettingsRows(), Function(b) CStr(b.Tag) = "User_Accounts_Access_Levels")
        ' The categories after the guarded one are still listed.
        Assert.Contains(SettingsRows(), Function(b) CStr(b.Tag) = "ValidateVolumes")

        Authority.LoadPermissions(2)
        Dim adminSettings As New daltaRa.Editor_Settings()
        adminSettings.Loadform_panel(Nothing, EnumPermission.Edit_Settings)
        Assert.Contains(SettingsRows(), Function(b) CStr(b.Tag) = "User_Accounts_Access_Levels")
        ActiveSession.LogOut()
    End Sub

    ''' <summary>
    ''' Saving the settings on a database made without the password format setting (UPWFormat)
    ''' adds it, with the default format.
    ''' </summary>
    <Fact>
    Public Sub SavingTheSettingsAddsAMissingPasswordFormat()
        Dim settings As DbSettingRepository = SysData.UofW.Settings
        Dim format As DbSetting = settings.GetSingle("UPWFormat")
        Dim saved As New DbSetting()
        For Each column As PropertyInfo In GetType(DbSetting).GetProperties().Where(Function(p) p.IsDefined(GetType(System.Data.Linq.Mapping.ColumnAttribute), True))
            column.SetValue(saved, column.GetValue(format))
        Next
        settings.Delete(format)
        settings.SaveChanges()
        Try
            GetType(daltaRa.LogIn).Assembly.GetType("daltaRa.SystemSettings").GetMethod("UpdateCommonSettings").Invoke(Nothing, Nothing)
            Assert.Equal("8-aA0@", settings.GetSingle("UPWFormat").Value)
        Finally
            If settings.GetSingle("UPWFormat") IsNot Nothing Then settings.Delete(settings.GetSingle("UPWFormat"))
            settings.SaveChanges()
            settings.Add(saved)
            settings.SaveChanges()
        End Try
    End Sub

    ''' <summary>
    ''' Help for a topic the help database does not hold, asked while the help form's current
    ''' page is one it does not hold either (as Home leaves it, "Menu"), shows the Not Available
    ''' page.
    ''' </summary>
    <Fact>
    Public Sub HelpOnATopicNotHeldShowsTheNotAvailablePage()
        Using help As New daltaRa.frmHelp()
            SetField(help, "CurrentHelpName", "Menu")
            help.LoadForm("No Such Topic")
            Assert.Contains("Information on the above subject is not available", CType(GetField(help, "mRtfDialog"), RichTextBox).Text)
        End Using
    End Sub

    ''' <summary>
    ''' A help page taller than the help window grows its page to the height the text control
    ''' reports for its content, so the scroll buttons can move it. (Windows' rich edit control
    ''' reports it on its own; Mono's never does, so it is reported here.)
    ''' </summary>
    <Fact>
    Public Sub ALongHelpPageGrowsToItsContent()
        Dim lines As String = String.Concat(Enumerable.Range(1, 80).Select(Function(i) "Line " & i & "\par "))
        HelpData.UofW.Help.Add(New DbHelp With {.HelpKey = "Long Page", .HelpData = System.Text.Encoding.ASCII.GetBytes("{\rtf1\ansi\deff0{\fonttbl{\f0\fswiss Arial;}}\pard\f0\fs20 " & lines & "}")})
        HelpData.UofW.Help.SaveChanges()
        Try
            Using help As New daltaRa.frmHelp()
                help.LoadForm("Long Page")
                Dim page As RichTextBox = CType(GetField(help, "mRtfDialog"), RichTextBox)
                Invoke(page, "OnContentsResized", New ContentsResizedEventArgs(New Drawing.Rectangle(0, 0, page.Width, 1600)))
                Assert.True(page.Height > CType(GetField(help, "HelpScroller"), Control).Height)
            End Using
        Finally
            HelpData.UofW.Help.Delete("Long Page")
            HelpData.UofW.Help.SaveChanges()
        End Try
    End Sub

    ''' <summary>
    ''' A help page read from its file, as the workflow editor's task list opens the next task's
    ''' help, after a page from the help database that has no file: the page's own file is read.
    ''' </summary>
    <Fact>
    Public Sub AHelpPageFromItsFileFollowsAPageFromTheDatabase()
        Dim pageFile As String = Path.Combine(daltaRaSpecialFolders.HelpFolder, "File Page.rtf")
        File.WriteAllText(pageFile, "{\rtf1\ansi\deff0{\fonttbl{\f0\fswiss Arial;}}\pard\f0\fs20 The page of its file\par }")
        HelpData.UofW.Help.Add(New DbHelp With {.HelpKey = "Stored Page", .HelpData = System.Text.Encoding.ASCII.GetBytes("{\rtf1\ansi\deff0{\fonttbl{\f0\fswiss Arial;}}\pard\f0\fs20 A stored page\par }")})
        HelpData.UofW.Help.SaveChanges()
        Try
            Using help As New daltaRa.frmHelp()
                help.LoadForm("Stored Page")
                help.ShowHelp_FromFile("File Page")
                Assert.Contains("The page of its file", CType(GetField(help, "mRtfDialog"), RichTextBox).Text)
            End Using
        Finally
            File.Delete(pageFile)
            HelpData.UofW.Help.Delete("Stored Page")
            HelpData.UofW.Help.SaveChanges()
        End Try
    End Sub

    ''' <summary>
    ''' An HTML help page is shown in a web page, not in the RTF page the zoom buttons zoom: they
    ''' can't be pressed on it.
    ''' </summary>
    <Fact>
    Public Sub AnHtmlHelpPageCannotBeZoomed()
        HelpData.UofW.Help.Add(New DbHelp With {.HelpKey = "HTML Page", .HelpData = System.Text.Encoding.ASCII.GetBytes("<HTML><body>An HTML help page</body></HTML>")})
        HelpData.UofW.Help.SaveChanges()
        Try
            Using help As New daltaRa.frmHelp()
                help.LoadForm("HTML Page")
                Assert.All(CType(GetField(help, "ButZoom"), daltaRa.but_SimpleButton()), Sub(zoom) Assert.False(zoom.Enabled))
            End Using
        Finally
            HelpData.UofW.Help.Delete("HTML Page")
            HelpData.UofW.Help.SaveChanges()
        End Try
    End Sub

    ''' <summary>
    ''' The round arrow button (but_ArrowButtonX), of the kind of the settings list's arrows: a
    ''' press released at once clicks it once.
    ''' </summary>
    <Fact>
    Public Sub AShortPressOfTheRoundArrowButtonClicksItOnce()
        Dim clicks As Integer = 0
        Using arrow As New daltaRa.but_ArrowButtonX()
            AddHandler arrow.ButCLick, Sub(sender, e) clicks += 1
            Dim press As New MouseEventArgs(MouseButtons.Left, 1, 20, 20, 0)
            Invoke(arrow, "OnMouseDown", press)
            Invoke(arrow, "OnMouseUp", press)
        End Using
        Assert.Equal(1, clicks)
    End Sub

    ''' <summary>
    ''' The round arrow button with an image laid out stretched shows the image on its face.
    ''' </summary>
    <Fact>
    Public Sub TheRoundArrowButtonShowsItsStretchedImage()
        Using image As New Drawing.Bitmap(4, 4), arrow As New daltaRa.but_ArrowButtonX With {.BackgroundImageLayout = ImageLayout.Stretch}
            Using g As Drawing.Graphics = Drawing.Graphics.FromImage(image)
                g.Clear(Drawing.Color.Red)
            End Using
            arrow.Image = image
            Using shown As New Drawing.Bitmap(arrow.Width, arrow.Height)
                arrow.DrawToBitmap(shown, New Drawing.Rectangle(0, 0, arrow.Width, arrow.Height))
                Assert.Equal(Drawing.Color.Red.ToArgb(), shown.GetPixel(arrow.Width \ 2, arrow.Height \ 2).ToArgb())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The rows the settings list holds (the module EditorSettings keeps them).
    ''' </summary>
    Private Shared Function SettingsRows() As List(Of daltaRa.but_ListButton)
        Dim editorSettings As Type = GetType(daltaRa.LogIn).Assembly.GetType("daltaRa.EditorSettings")
        Return CType(editorSettings.GetField("ButList").GetValue(Nothing), List(Of daltaRa.but_ListButton))
    End Function
End Class
