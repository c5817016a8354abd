Imports System.Reflection
Imports System.Windows.Forms
Imports daltaRa.Common
Imports daltaRa.Data
Imports daltaRa.Database

''' <summary>
''' User accounts: the access level chosen in the account editor's drop-down, and the
''' password history that a password change keeps.
''' </summary>
<Collection("ProgramDataFolder")>
Public Class AccountsTests
    Implements IClassFixture(Of EditorDatabase)

    Public Sub New(fixture As EditorDatabase)
        ' The page sizes the base form sets at the start.
        Dim program As Assembly = GetType(daltaRa.LogIn).Assembly
        Dim settings As Type = program.GetType("daltaRa.SystemSettings")
        settings.GetMethod("UpdateCommonSettings").Invoke(Nothing, Nothing)
        settings.GetMethod("SetScreenSize").Invoke(Nothing, Nothing)
        program.GetType("daltaRa.Header_New").GetMethod("SetSize_New").Invoke(Nothing, New Object() {New Form(), False, False, False, True})
    End Sub

    ''' <summary>
    ''' Access Level opens the drop-down of levels; Administrator picked in it is shown on the
    ''' button and saved with the new account.
    ''' </summary>
    <Fact>
    Public Sub AnAccessLevelChosenInTheDropDownIsSaved()
        ' The editor offers administrator levels to an administrator.
        ActiveSession.User.Username = "Admin"
        ActiveSession.User.LoginTime = DateTime.Now
        Authority.LoadPermissions(SysData.UofW.UserRepository.GetSingle("Admin").AccessLevelID)
        Dim editor As New daltaRa.Editor_Users()
        editor.LoadForm(New Form())
        Using New DialogCloser()
            editor.ButFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "Create New User Account"}, EventArgs.Empty)
            ' What the keyboard entries of the account panel set.
            Dim account As DbUser = CType(GetField(editor, "mSelectedUser"), DbUser)
            account.FullName = "Ada Level"
            account.Username = "alevel"
            account.TemporaryPassword = "temp1234"

            ' The list's button that shows Administrator is clicked; without one the list is
            ' closed unchosen.
            Dim shown As New List(Of String)
            Dim picker As Timer = WhenOpen(Of daltaRa.DropDownList)(
                Sub(list)
                    Dim items = Controls(Of daltaRa.but_ListButton)(list)
                    shown.AddRange(items.Select(Function(b) b.Text))
                    Dim item = items.FirstOrDefault(Function(b) b.Text = "Administrator")
                    If item Is Nothing Then
                        list.Close()
                    Else
                        Invoke(list, "Item_Click", item, Nothing)
                    End If
                End Sub)
            Dim levelButton = CType(GetField(editor, "butUserAccessLevel"), daltaRa.but_ListButton)
            Invoke(editor, "ButUserAccessLevel_Click", levelButton, EventArgs.Empty)
            picker.Dispose()
            Assert.Contains("Operator", shown)
            Assert.Equal("Administrator", levelButton.AuxText)

            editor.ButFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "Save"}, EventArgs.Empty)
        End Using
        editor.Dispose()

        Using uofw As New DbUnitOfWork(SysData.Database())
            Assert.Equal(uofw.UserAccessLevels.GetAll().Single(Function(l) l.AccessLevelTitle.Trim() = "Administrator").AccessLevelID,
                         uofw.UserRepository.GetSingle("alevel").AccessLevelID)
        End Using
    End Sub

    ''' <summary>
    ''' A new account is saved, then picked again in the list, given another user name and saved:
    ''' it is stored under the new name only, and the old name is gone.
    ''' </summary>
    <Fact>
    Public Sub ANewAccountRenamedBeforeItsFirstLogInIsStoredUnderTheNewNameOnly()
        ActiveSession.User.Username = "Admin"
        ActiveSession.User.LoginTime = DateTime.Now
        Authority.LoadPermissions(SysData.UofW.UserRepository.GetSingle("Admin").AccessLevelID)
        Dim editor As New daltaRa.Editor_Users()
        editor.LoadForm(New Form())
        Using New DialogCloser()
            editor.ButFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "Create New User Account"}, EventArgs.Empty)
            ' What the keyboard entries and the access level list of the account panel set.
            Dim account As DbUser = CType(GetField(editor, "mSelectedUser"), DbUser)
            account.FullName = "Rita Renamed"
            account.Username = "rold"
            account.TemporaryPassword = "temp1234"
            account.AccessLevelID = SysData.UofW.UserAccessLevels.GetAll().Single(Function(l) l.AccessLevelTitle.Trim() = "Operator").AccessLevelID
            editor.ButFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "Save"}, EventArgs.Empty)

            ' The account's button in the list is pressed and its User Name entered anew.
            Dim listed = CType(GetField(editor, "UserList"), List(Of daltaRa.but_ListButton))
            editor.ButList_Click(listed.Single(Function(b) b.AuxText = "rold"), EventArgs.Empty)
            CType(GetField(editor, "mSelectedUser"), DbUser).Username = "rnew"
            editor.ButFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "Save"}, EventArgs.Empty)
        End Using
        editor.Dispose()

        Using uofw As New DbUnitOfWork(SysData.Database())
            Assert.Equal("Rita Renamed", uofw.UserRepository.GetSingle("rnew")?.FullName)
            Assert.Null(uofw.UserRepository.GetSingle("rold"))
        End Using
    End Sub

    ''' <summary>
    ''' User > Change Password keeps the password it replaces, so changing back to it is refused
    ''' with the log-in's message; the first save of each change succeeds.
    ''' </summary>
    <Fact>
    Public Sub APasswordChangeKeepsThePreviousPasswordAndReusingItIsRefused()
        ActiveSession.LogOut()
        Using New DialogCloser()
            ' The first log-in replaces the temporary password.
            Assert.True(LogInAs("Admin", "admin", "Daltara01", True))
            Assert.Equal("", ChangePassword("Daltara01", "Daltara02"))
            Assert.Equal("Use a password that has not been used recently", ChangePassword("Daltara02", "Daltara01"))
        End Using

        Using uofw As New DbUnitOfWork(SysData.Database())
            Dim admin As DbUser = uofw.UserRepository.GetSingle("Admin")
            Assert.True(admin.IsPasswordMatch("Daltara02"))
            Assert.Equal(DbUser.GeneratePasswordHash("Daltara01", "Admin"), admin.PW_1)
        End Using
        Dim errorLog As String = TelroLix.Core.SoftwareUpdateHandler.DatabaseErrorLogFile
        Assert.False(File.Exists(errorLog) AndAlso File.ReadAllText(errorLog).Contains("Row not found or changed"))
    End Sub

    ''' <summary>
    ''' The header's User > Change Password for the logged-in user: current password, the new
    ''' one twice, Change. Returns the error the log-in form shows ("" for none).
    ''' </summary>
    Private Shared Function ChangePassword(current As String, newPassword As String) As String
        Dim login As New daltaRa.LogIn()
        login.LoadForm(Nothing, daltaRa.LogIn.EnumLoginType.Login)
        login.ButOption_Click(New daltaRa.but_ListButton With {.Tag = "Change"}, EventArgs.Empty)
        SetField(login, "PassWord", current)
        SetField(login, "PassWord_new", newPassword)
        SetField(login, "PassWord_confirm", newPassword)
        login.ButMainFunc_Click(New daltaRa.but_SimpleButton With {.Tag = "Change"}, EventArgs.Empty)
        Dim shown As String = CType(GetField(login, "pnlErr"), Control).Text
        login.Dispose()
        Return If(shown, "")
    End Function

    Private Shared Function Controls(Of T As Control)(parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each child As Control In parent.Controls
            If TypeOf child Is T AndAlso child.Visible Then found.Add(CType(child, T))
            found.AddRange(Controls(Of T)(child))
        Next
        Return found
    End Function
End Class
